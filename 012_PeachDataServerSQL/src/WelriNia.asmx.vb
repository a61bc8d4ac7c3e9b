' Routes one text command to the method that carries it out and returns that method's string
' result. getFunction receives an array whose first element names the operation and whose later
' elements are its arguments by position. It lowercases the name, picks the matching Case,
' converts the positional strings to the types the target method expects, calls it, and stores the
' outcome both in threadResult and in its own return value. Failures come back as text beginning
' with "!" rather than as exceptions, whether the name is unknown or the call throws. Many
' branches first normalise a database file name or a folder value, and several choose between a
' file-based and an SQL variant of the same operation by testing the connection value with
' PBS.isSQLConnection.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Cryptography
Imports GemBox.Spreadsheet
Imports Microsoft.Win32
Imports System.Reflection
Imports System.IO.Compression
Imports Microsoft.Reporting.WebForms

Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio

#Region "getFunction"
    ''' <summary>
    ''' Dispatches a request held in rp to one worker method. rp(0) is the operation name, matched
    ''' without regard to case, and rp(1) onward are its arguments in a fixed order that differs per
    ''' operation. Required arguments are read directly by index, so a short array raises an index
    ''' error that the Catch turns into a "!" result. Optional arguments are only read when
    ''' parameterCount is large enough. Whatever string the worker returns is passed back unchanged,
    ''' and the same string is also left in threadResult for callers that read that member instead
    ''' of the return value.
    ''' </summary>
    Friend Function getFunction(ByVal rp() As String) As String
        Dim MyResult As String
        ' parameterCount starts as the array length and is lowered by one when the last element
        ' looks like a trailing numeric token. It is only used in the optional-argument tests and
        ' in the Catch, never to bound the direct reads of required positions.
        Dim parameterCount As Integer = 0
        ' The locals declared from here to the start of the Try live for the whole procedure and
        ' are shared by every Case. They are reused with different meanings: companyname holds a
        ' folder path, a connection string or a company value depending on the request. A Case
        ' that needs a private variable declares it inside its own block. Such a block variable
        ' may not reuse any of these outer names, because VB rejects a block local that hides a
        ' local of the enclosing procedure.
        Dim mypath As String
        Dim tablename As String
        Dim myinstring As String
        Dim firstmonth As String
        Dim lastmonth As String
        Dim field As String
        Dim fromfield As String
        Dim tfield As String
        Dim value As String
        Dim fieldcaption As String
        Dim requestname As String
        ' requestkey is an Integer, so the value assigned to it in the statistics Cases is
        ' converted to a whole number before it is passed on.
        Dim requestkey As Integer
        Dim productname As String
        Dim indexname As String
        Dim keyname As String
        Dim respfieldnames As String
        Dim productcode As String
        Dim datatype As String
        Dim statusfield As String
        Dim supplier As String
        Dim create As Boolean
        Dim catcode As String
        ' obs is only given a value from the request in the calcglbalance Case; it starts as False
        ' so that reading it elsewhere would still see a defined value.
        Dim obs As Boolean = False
        Dim xstocks As String
        Dim xdata As String
        ' periodend is set by an If/Else in each Case that uses it, so it always holds the fnTrue
        ' result of that Case's flag position rather than a value left over from an earlier
        ' request.
        Dim periodend As Boolean
        ' fix is declared as String but receives Val results, so it holds the number's text form:
        ' an argument of "3abc" gives Val 3 and fix becomes "3", and an empty argument gives "0".
        Dim fix As String
        Dim dbtype As String
        Dim customercode As String
        ' nextperiod is an Integer filled from Val, so the Double that Val returns is rounded when
        ' it is stored; "7.6" becomes 8 and "7" stays 7.
        Dim nextperiod As Integer
        Dim period As String
        Dim companyname As String
        Dim suppliercode As String
        Dim seriescode As String
        Dim targetfield As String
        Dim afield2 As String
        ' The count starts as the full length and is only trimmed when there are at least two
        ' elements, so the operation name itself is never treated as a trailing token.
        parameterCount = rp.Length
        If parameterCount > 1 Then
            ' A last element of at least eight characters that IsNumeric accepts is not counted as
            ' an argument. For example {"initialisedatabases", "co", "12345678"} has length 3 but
            ' parameterCount 2, so the optional maxReports test fails and 32 is kept. The same
            ' last element could still be read by a Case that indexes that position directly,
            ' because only the optional tests use parameterCount. Both halves of the condition are
            ' evaluated, which is harmless here since neither can throw for a non-empty string.
            If rp(rp.Length - 1).Length >= 8 And IsNumeric(rp(rp.Length - 1)) Then
                parameterCount = rp.Length - 1
            End If
        End If
        ' Everything that reads rp(0) or any argument is inside this Try, so a missing position, a
        ' failed string conversion or an exception from a worker method all end in the Catch and
        ' produce a "!" string instead of an exception for the caller. The array itself must not
        ' be Nothing, because its Length is read above, before the Try begins.
        Try
            Dim function_lcase As String
            ' Lowercasing the name makes "GetDX", "getdx" and "GETDX" select the same Case. Every
            ' Case label is written in lowercase for this reason, and a new label must be too or
            ' it can never match.
            function_lcase = LCase(rp(0))
            ' MyResult starts as an empty string so that a Case whose only call sits inside an If
            ' that is not taken still returns "" rather than Nothing. This is what the caller
            ' receives from the file-only Cases when the connection value is an SQL connection.
            MyResult = ""
            ' VB runs only the first Case whose label matches, then each branch ends with Exit
            ' Function, so no code after the Select runs for a matched name.
            Select Case function_lcase

                ' The version text is returned as it is, without the "!" prefix, so callers can
                ' tell it apart from an error.
                Case "getversion"
                    MyResult = POLVersion
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Eight arguments are read by position; the file position and size go through
                ' PBS.fnVal to become Doubles and the delete flag goes through PBS.fnTrue, so
                ' these three may arrive in whatever text form those helpers accept.
                Case "appendbinarydata"
                    Dim firstfile As String = rp(1)
                    Dim secondfile As String = rp(2)
                    Dim secondfilenewname As String = rp(3)
                    Dim newappendedfilename As String = rp(4)
                    Dim filepath As String = rp(5)
                    Dim filepos As Double = PBS.fnVal(rp(6))
                    Dim filesize As Double = PBS.fnVal(rp(7))
                    Dim deletesource As Boolean = PBS.fnTrue(rp(8))
                    MyResult = appendBinarydata(firstfile, secondfile, secondfilenewname, newappendedfilename, filepath, filepos, filesize, deletesource)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Four arguments are required. The date stamp is taken through Val and stored back
                ' into a String, so only its leading numeric part survives: "0042x" becomes 42 and
                ' is passed as "42", and a non-numeric value becomes "0".
                Case "appendpbspostdata"
                    Dim firstfile As String = rp(1)
                    Dim secondfile As String = rp(2)
                    Dim destinationpath As String = rp(3)
                    Dim datestamp As String = Val(rp(4))
                    MyResult = appendPBSPostData(firstfile, secondfile, destinationpath, datestamp)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Six arguments are read by position and the last is turned into a Boolean by
                ' PBS.fnTrue before zipcopyextract is called with them in the same order.
                Case "zipcopyextract" '"ZipCopyextract", companyname, tempfolder, sourcepath, destinationpath, filename, deletedestination
                    companyname = rp(1)
                    Dim tempfolder As String = rp(2) 'c:/windows/temp/
                    Dim sourcepath As String = rp(3)
                    Dim destinationpath As String = rp(4)
                    Dim filename As String = rp(5)
                    Dim deletetarget As Boolean = PBS.fnTrue(rp(6))
                    MyResult = zipcopyextract(companyname, tempfolder, sourcepath, destinationpath, filename, deletetarget)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' As in appendpbspostdata, the date stamp goes through Val and is passed as the
                ' text of a number, so leading zeros and any trailing non-digits are dropped.
                Case "processpbspost" 'v V3.1.4.1
                    companyname = rp(1)
                    Dim datestamp As String = Val(rp(2))
                    MyResult = processPBSPost(companyname, datestamp)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Only the company value is read; it is passed straight to recoverDatabases with
                ' no default applied.
                Case "recoverdatabases" 'v V3.1.4.1
                    companyname = rp(1)
                    MyResult = recoverDatabases(companyname)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' This Case reads no arguments, so a request holding only the operation name is
                ' enough.
                Case "getservertoken" 'v V3.1.1.7
                    MyResult = getToken()
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Like getservertoken, this needs nothing beyond the operation name.
                Case "getserverdrives" 'v V3.1.1.7
                    MyResult = getServerDrives()
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function

                ' The company value is passed through unchanged; unlike several later Cases, "p"
                ' is not replaced by the default folder here.
                Case "refreshpbsdate" 'v V3.0.9.6
                    companyname = rp(1)
                    MyResult = refreshPbsDate(companyname)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' companyname and datatype are both required; neither is normalised before
                ' getDBversion sees them.
                Case "getdbversion" 'v V2.2.9.9
                    companyname = rp(1)
                    datatype = rp(2)
                    MyResult = getDBversion(companyname, datatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The user name and password are read from the third and fourth argument
                ' positions, and the fifth argument of verifyUser is always False from this entry
                ' point.
                Case "verifyuser" 'v V2.2.9.9
                    companyname = rp(1)
                    datatype = rp(2)
                    requestname = rp(3)
                    Dim password As String = rp(4)
                    MyResult = verifyUser(companyname, datatype, requestname, password, False)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Only the company value is read and handed to checkLogFile.
                Case "checklogfile"
                    companyname = rp(1)
                    MyResult = checkLogFile(companyname)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Unlike most Cases, the first argument here is a user name rather than a company
                ' value. The two access flags go through PBS.fnTrue, and the last argument of
                ' Getv12User is always False from this entry point.
                Case "getv12user" 'v V2.2.9.5
                    Dim username As String = rp(1)
                    Dim stringpassword As String = rp(2)
                    Dim readaccess As Boolean = PBS.fnTrue(rp(3))
                    Dim setaccess As Boolean = PBS.fnTrue(rp(4))
                    MyResult = Getv12User(username, stringpassword, readaccess, setaccess, False)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Same argument layout as verifyuser, but the call goes to verifyv12User, which
                ' takes no fifth flag.
                Case "verifyv12user" 'v V2.2.9.5
                    companyname = rp(1)
                    datatype = rp(2)
                    requestname = rp(3)
                    Dim password As String = rp(4)
                    MyResult = verifyv12User(companyname, datatype, requestname, password)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The half-month value is parsed with Val, so an empty or non-numeric argument
                ' becomes 0 rather than raising an error.
                Case "gethasharray" 'v V2.2.9.0
                    Dim POLcode As String = rp(1)
                    requestname = rp(2)
                    Dim halfmonth As Double = Val(rp(3))
                    MyResult = getHashArray(POLcode, requestname, halfmonth)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Three arguments are passed through as text with no conversion.
                Case "getpoluser" 'v V2.2.8.4
                    Dim POLcode As String = rp(1)
                    Dim requestuser As String = rp(2)
                    Dim requestpass As String = rp(3)
                    MyResult = GetPOLUser(POLcode, requestuser, requestpass)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The verify type sits between the user and the password, so the password is the
                ' fourth argument here but the third in getpoluser.
                Case "verifypoluser" 'v V2.2.8.4
                    Dim POLcode As String = rp(1)
                    Dim requestuser As String = rp(2)
                    Dim verifytype As String = rp(3)
                    Dim requestpass As String = rp(4)
                    MyResult = VerifyPOLUser(POLcode, requestuser, verifytype, requestpass)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The data type is kept in a block-local variable, mydatatype, rather than the
                ' shared datatype local, and all three arguments reach getMobileUserPDX unchanged.
                Case "getmobileuserpdx"
                    companyname = rp(1)
                    Dim mydatatype As String = rp(2)
                    requestname = rp(3)
                    MyResult = getMobileUserPDX(companyname, mydatatype, requestname)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The shared value local carries the first argument; the password is the second
                ' and both go to encryptDatabase as text.
                Case "encryptdatabase"
                    value = rp(1)
                    Dim Mypassword As String = rp(2)
                    MyResult = encryptDatabase(value, Mypassword)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Mirror of encryptdatabase, with the same two positions, calling decryptDatabase.
                Case "decryptdatabase"
                    value = rp(1)
                    Dim Mypassword As String = rp(2)
                    MyResult = decryptDatabase(value, Mypassword)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Two data-type arguments are read: datatype2 from the second position and the
                ' shared datatype from the fourth, and they are passed in that order.
                Case "logviewdx" 'v V2.2.5.4
                    Dim requestuser As String = rp(1)
                    Dim datatype2 As String = rp(2)
                    Dim viewname2 As String = rp(3)
                    datatype = rp(4)
                    MyResult = logviewdx(requestuser, datatype2, viewname2, datatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The shared fromfield, tfield and tablename locals carry the three arguments
                ' straight to flagUnpaidStktrans.
                Case "flagunpaidstktrans" 'v V2.2.5.4
                    fromfield = rp(1)
                    tfield = rp(2)
                    tablename = rp(3)
                    MyResult = flagUnpaidStktrans(fromfield, tfield, tablename)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Only the zip file and target are taken from the request; the third argument of
                ' extractZipFile is always an empty string from here.
                Case "extractzipfile" 'v V2.2.5.3
                    Dim zipfile As String = rp(1)
                    Dim locfile As String = rp(2)
                    MyResult = extractZipFile(zipfile, locfile, "")
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The lock duration goes through Val into an Integer, so "2.5" becomes 2 under
                ' VB's round-half-to-even conversion and a non-numeric value becomes 0.
                Case "lockdatabase" 'v V2.2.4.1
                    companyname = rp(1)
                    Dim lockname As String = rp(2)
                    Dim lockcaption As String = rp(3)
                    Dim lockdays As Integer = Val(rp(4))
                    MyResult = lockDatabase(companyname, lockname, lockcaption, lockdays)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Only the company value is needed to release the lock.
                Case "unlockdatabase" 'v V2.2.4.1
                    companyname = rp(1)
                    MyResult = unlockDatabase(companyname)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The third argument of getLockStatus is always an empty string from this entry
                ' point.
                Case "getlockstatus" 'v V2.2.4.1
                    companyname = rp(1)
                    Dim lockname As String = rp(2)
                    MyResult = getLockStatus(companyname, lockname, "")
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Returns whatever getSQLServerDBName derives from the company value; no "p"
                ' default is applied.
                Case "getsqlserverdbname" 'v V2.2.4.1
                    companyname = rp(1)
                    MyResult = getSQLServerDBName(companyname)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Same single-argument layout as getsqlserverdbname, calling getSQLServerDataPath.
                Case "getsqlserverdatapath" 'v V2.2.4.1
                    companyname = rp(1)
                    MyResult = getSQLServerDataPath(companyname)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The server, database name and file path are passed as text in the order they
                ' arrive.
                Case "backupserverdb" 'v V2.2.4.1
                    Dim sqlserver As String = rp(1)
                    Dim dbname As String = rp(2)
                    Dim filepath As String = rp(3)
                    MyResult = backupSQLServerDB(sqlserver, dbname, filepath)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Adds a fourth argument, the file suffix, to the backup layout before calling
                ' RestoreSQLServerDB.
                Case "restoreserverdb" 'v V2.2.4.1
                    Dim sqlserver As String = rp(1)
                    Dim dbname As String = rp(2)
                    Dim filepath As String = rp(3)
                    Dim filesuffix2 As String = rp(4)
                    MyResult = RestoreSQLServerDB(sqlserver, dbname, filepath, filesuffix2)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Only the company value is read.
                Case "resetdatabases" 'v V2.2.2.9
                    companyname = rp(1)
                    MyResult = resetDatabases(companyname)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The choice between the two checks is made from the connection string in the
                ' second argument, not from the path in the first: when PBS.isSQLConnection
                ' rejects it, the file-based CheckPBS runs, otherwise CheckPBSSQL.
                Case "checkpbs"
                    mypath = rp(1)
                    Dim connectionstr As String = rp(2)
                    If Not PBS.isSQLConnection(connectionstr, "") Then
                        MyResult = CheckPBS(mypath, connectionstr)
                    Else
                        MyResult = CheckPBSSQL(mypath, connectionstr)
                    End If
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The archive-days value is optional and defaults to 0. It is only forwarded to
                ' the file-based RefreshPBS; the SQL branch is called with the path and connection
                ' string alone.
                Case "refreshpbs" 'v V2.2.0.4
                    Dim mypath2 As String = rp(1)
                    Dim connectionstring As String = rp(2)
                    Dim archivedays As Integer = 0
                    ' With {"refreshpbs", path, conn, "30"} parameterCount is 4, so archivedays
                    ' becomes 30; with {"refreshpbs", path, conn} it stays 0.
                    If parameterCount > 3 Then
                        archivedays = PBS.fnVal(rp(3))
                    End If
                    If Not PBS.isSQLConnection(connectionstring, "") Then
                        MyResult = RefreshPBS(mypath2, connectionstring, archivedays)
                    Else
                        MyResult = refreshPBSSQL(mypath2, connectionstring)
                    End If
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The path comes first and the company value second, which is the reverse of most
                ' Cases in this method.
                Case "refreshdb"
                    mypath = rp(1)
                    companyname = rp(2)
                    MyResult = RefreshDB(mypath, companyname)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Four text arguments go straight to flagDuplicates in the order they arrive.
                Case "flagduplicates" 'v
                    fromfield = rp(1)
                    tfield = rp(2)
                    tablename = rp(3)
                    statusfield = rp(4) 'Autokey
                    MyResult = flagDuplicates(fromfield, tfield, tablename, statusfield)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The company value both selects the variant and is passed to it: a value
                ' PBS.isSQLConnection accepts goes to updatev12LicenceSQL, anything else to
                ' updatev12Licence.
                Case "updatev12licence"
                    companyname = rp(1)
                    Dim licencekey As String = rp(2)
                    If Not PBS.isSQLConnection(companyname, "") Then
                        MyResult = updatev12Licence(companyname, licencekey)
                    Else
                        MyResult = updatev12LicenceSQL(companyname, licencekey)
                    End If
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Same file-versus-SQL split as updatev12licence, decided from the company value,
                ' with the hashed key and the third argument passed through unchanged.
                Case "checkv12licence"
                    companyname = rp(1)
                    Dim hashedkey As String = rp(2)
                    Dim ibs As String = rp(3)
                    If Not PBS.isSQLConnection(companyname, "") Then
                        MyResult = checkv12licence(companyname, hashedkey, ibs)
                    Else
                        MyResult = checkv12licenceSQL(companyname, hashedkey, ibs)
                    End If
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The cache flag in the fourth position goes through PBS.fnTrue; the user code and
                ' activity are passed as text.
                Case "updateuserlog"
                    companyname = rp(1)
                    Dim UserCode As String = rp(2)
                    Dim activity As String = rp(3)
                    Dim usecache As Boolean = PBS.fnTrue(rp(4))
                    MyResult = updateuserlog(companyname, UserCode, activity, usecache)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' maxReports defaults to 32 and is replaced by Val of the second argument only
                ' when parameterCount exceeds 2. For example {"initialisedatabases", "co", "64"}
                ' passes 64, while a non-numeric second argument passes 0 because Val returns 0.
                Case "initialisedatabases"
                    companyname = rp(1)
                    Dim maxReports As Integer = 32
                    If parameterCount > 2 Then
                        maxReports = Val(rp(2))
                    End If
                    MyResult = initialiseDatabases(companyname, maxReports)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The second argument is named tablename but is handed to
                ' initialiseHistoryDatabases through PBS.fnVal, so it is used as a number. The
                ' optional maxReports moves to the third position and still defaults to 32.
                Case "initialisehistorydatabases"
                    companyname = rp(1)
                    tablename = rp(2)
                    Dim maxReports As Integer = 32
                    If parameterCount > 3 Then
                        maxReports = Val(rp(3))
                    End If
                    MyResult = initialiseHistoryDatabases(companyname, PBS.fnVal(tablename), maxReports)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The password is a block-local variable passed with the company value to
                ' CreateGLOB.
                Case "createglob" 'v2.1.7.3
                    companyname = rp(1)
                    Dim Mypassword As String = rp(2)
                    MyResult = CreateGLOB(companyname, Mypassword)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Four arguments are required; the fourth is the only place where the shared obs
                ' flag is set from the request.
                Case "calcglbalance" 'v2.1.7.3
                    companyname = rp(1)
                    datatype = rp(2)
                    tablename = rp(3)
                    obs = PBS.fnTrue(rp(4))
                    MyResult = calcGLBalance(companyname, datatype, tablename, obs)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Only the company value and data type are needed.
                Case "updateglbalance" 'v2.1.7.3
                    companyname = rp(1)
                    datatype = rp(2)
                    MyResult = UpdateGLBalance(companyname, datatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Three text arguments are passed through to GLRePostTrading.
                Case "glreposttrading" 'v2.1.7.3
                    companyname = rp(1)
                    datatype = rp(2)
                    tablename = rp(3)
                    MyResult = GLRePostTrading(companyname, datatype, tablename)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Three trailing arguments are optional, each with its own default: reposttrading
                ' False, tablename2 "" and obs2 False. They are tested one by one against
                ' parameterCount, so a caller may stop after any of them, but cannot skip one and
                ' supply a later one.
                Case "glrebuild" 'v2.1.7.3
                    companyname = rp(1)
                    datatype = rp(2)
                    Dim reposttrading As Boolean = False
                    If parameterCount > 3 Then
                        reposttrading = PBS.fnTrue(rp(3))
                    End If
                    Dim tablename2 As String = ""
                    If parameterCount > 4 Then
                        tablename2 = rp(4)
                    End If
                    Dim obs2 As Boolean = False
                    If parameterCount > 5 Then
                        obs2 = PBS.fnTrue(rp(5))
                    End If
                    MyResult = GLRebuild(companyname, datatype, reposttrading, tablename2, obs2)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Both trailing arguments are optional; without them UpdateGLPost receives an
                ' empty table name and segment 0.
                Case "updateglpost" 'v2.1.7.3
                    Dim sw As New Stopwatch
                    sw.Start()
                    companyname = rp(1)
                    Dim tablename2 As String = ""
                    If parameterCount > 2 Then
                        tablename2 = rp(2)
                    End If
                    Dim segnumber As Integer = 0
                    If parameterCount > 3 Then
                        ' The segment number goes through PBS.fnVal and is stored in an Integer,
                        ' so the numeric result is converted to a whole number before the call.
                        segnumber = PBS.fnVal(rp(3))
                    End If
                    MyResult = UpdateGLPost(companyname, tablename2, segnumber)
                    threadResult = MyResult
                    sw.Stop()
                    getFunction = MyResult
                    Exit Function
                ' Only the company value and data type are needed.
                Case "gettablenames"
                    companyname = rp(1)
                    datatype = rp(2)
                    MyResult = getTableNames(companyname, datatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Adds the table name as a third argument to the gettablenames layout.
                Case "getindexnames"
                    companyname = rp(1)
                    datatype = rp(2)
                    tablename = rp(3)
                    MyResult = getIndexNames(companyname, datatype, tablename)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Four text arguments are passed through; the second is the request name used as
                ' the key for the info field.
                Case "updateinfofield"
                    companyname = rp(1)
                    requestname = rp(2)
                    fieldcaption = rp(3)
                    value = rp(4)
                    MyResult = updateInfoField(companyname, requestname, fieldcaption, value)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The first argument here is a table name rather than a company value, so this
                ' request does not name a company.
                Case "addtablefields" 'v2.1.6.3
                    tablename = rp(1)
                    respfieldnames = rp(2)
                    fieldcaption = rp(3)
                    supplier = rp(4)
                    MyResult = AddTableFields(tablename, respfieldnames, fieldcaption, supplier)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Only the company value and data type are passed.
                Case "createtableuids"
                    companyname = rp(1)
                    datatype = rp(2)
                    MyResult = CreateTableUIDs(companyname, datatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The third argument is parsed with Val into an Integer, so a missing numeric part
                ' becomes 0 and a fraction is rounded.
                Case "getuidarray"
                    datatype = rp(1)
                    Dim tablename2 As String = rp(2)
                    Dim uidnum As Integer = Val(rp(3))
                    MyResult = getuidarray(datatype, tablename2, uidnum)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The number of periods comes from Val into an Integer, with the same rounding and
                ' zero-on-text behaviour as getuidarray.
                Case "getdatelist"
                    datatype = rp(1)
                    fieldcaption = rp(2)
                    Dim periodsrequired As Integer = Val(rp(3))
                    MyResult = getdatelist(datatype, fieldcaption, periodsrequired)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The company value and data type are passed unchanged to CreatePBSIndexes.
                Case "createpbsindexes" '(v2.1.3.5)
                    companyname = rp(1)
                    datatype = rp(2)
                    MyResult = CreatePBSIndexes(companyname, datatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Narrows createpbsindexes to a single table named in the third argument.
                Case "createpbstableindexes" '(v2.2.4.6)
                    companyname = rp(1)
                    datatype = rp(2)
                    tablename = rp(3)
                    MyResult = CreatePBSTableIndexes(companyname, datatype, tablename)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Narrows further to one index, whose name is the fourth argument.
                Case "createpbstableindex" '(v2.2.4.6)
                    companyname = rp(1)
                    datatype = rp(2)
                    tablename = rp(3)
                    indexname = rp(4)
                    MyResult = CreatePBSTableIndex(companyname, datatype, tablename, indexname)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Same two-argument layout as createpbsindexes, calling CreatePBSTables.
                Case "createpbstables" '(v2.1.3.5)
                    companyname = rp(1)
                    datatype = rp(2)
                    MyResult = CreatePBSTables(companyname, datatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Same two-argument layout, calling RepairDatabase.
                Case "repairdatabase" '(v2.1.4.8)
                    companyname = rp(1)
                    datatype = rp(2)
                    MyResult = RepairDatabase(companyname, datatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The read mode is optional and defaults to an empty string when only the file
                ' name is given.
                Case "readexcelfiledx" '(v2.1.7.0)
                    Dim filename As String = rp(1)
                    Dim readmode As String = ""
                    If parameterCount > 2 Then readmode = rp(2)
                    MyResult = readExcelFileDX(filename, readmode)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The request sends the file name before the data, but saveExcelFileDX takes the
                ' data first, so the two are swapped in the call. The read mode is optional in the
                ' third position.
                Case "saveexcelfiledx" '(v2.1.9.6)
                    Dim filename As String = rp(1)
                    Dim filedata As String = rp(2)
                    Dim readmode As String = ""
                    If parameterCount > 3 Then readmode = rp(3)
                    MyResult = saveExcelFileDX(filedata, filename, readmode)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The second argument, held in fieldcaption, is passed with the company value to
                ' getFileSize.
                Case "getfilesize"
                    companyname = rp(1)
                    fieldcaption = rp(2)
                    MyResult = getFileSize(companyname, fieldcaption)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The existing notes name the two arguments; both are passed as text to
                ' getFileData.
                Case "getfiledata"
                    requestname = rp(1) 'filename
                    fieldcaption = rp(2) 'data
                    MyResult = getFileData(requestname, fieldcaption)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The position is parsed into a Double and the size into an Integer, both through
                ' Val, so a non-numeric value reads as 0.
                Case "getpbspostdata" 'v V2.2.8.1
                    Dim filename As String = rp(1)
                    Dim datatype2 As String = rp(2)
                    Dim filepos As Double = Val(rp(3))
                    Dim filesize As Integer = Val(rp(4))
                    MyResult = getPbsPostData(filename, datatype2, filepos, filesize)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Unlike getpbspostdata, the position is passed on as the raw text, so any parsing
                ' happens inside updateFileData.
                Case "updatefiledata" 'v V2.2.8.1
                    Dim filename As String = rp(1)
                    Dim filedata As String = rp(2)
                    Dim filepos As String = rp(3)
                    MyResult = updateFileData(filename, filedata, filepos)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The file list in the third argument is passed as one string; splitting it is
                ' left to CopyRemoteFile.
                Case "copyremotefile"
                    Dim sourcepath As String = rp(1)
                    Dim destpath As String = rp(2)
                    Dim filenames As String = rp(3) 'list filename.ext,filename2.ext
                    MyResult = CopyRemoteFile(sourcepath, destpath, filenames)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                Case "getfileversion" 'v2.0.1.7
                    Dim filename As String = rp(1) 'filename
                    MyResult = GetFileVersion()
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Only the company value and data type are needed.
                Case "getinfofields" 'v2.1.2.1
                    companyname = rp(1)
                    datatype = rp(2)
                    MyResult = getInfoFields(companyname, datatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The field list is passed as text, and the last argument of updateInfoFields is
                ' always False from this entry point.
                Case "updateinfofields" 'v2.1.2.9
                    companyname = rp(1)
                    datatype = rp(2)
                    respfieldnames = rp(3)
                    MyResult = updateInfoFields(companyname, datatype, respfieldnames, False)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The data type comes first and the company value third here. The info-fields flag
                ' is optional and defaults to False.
                Case "getaddcontactsarraydx" 'v1.26
                    datatype = rp(1)
                    respfieldnames = rp(2)
                    companyname = rp(3)
                    requestname = rp(4)
                    Dim outinfofields As Boolean = False
                    If parameterCount > 5 Then
                        outinfofields = PBS.fnTrue(rp(5))
                    End If
                    MyResult = getAddContactsArrayDX(datatype, respfieldnames, companyname, requestname, outinfofields)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Two flags are required and three more are optional, each defaulting to False
                ' when parameterCount is too small. The final argument of GetCustomerPricingDX is
                ' always False from this entry point.
                Case "getcustomerpricingdx" 'v1.25
                    respfieldnames = rp(1)
                    companyname = rp(2)
                    requestname = rp(3)
                    Dim usecache As Boolean = PBS.fnTrue(rp(4))
                    Dim usematrix As Boolean = PBS.fnTrue(rp(5))
                    Dim outinfofields As Boolean = False
                    If parameterCount > 6 Then
                        outinfofields = PBS.fnTrue(rp(6))
                    End If
                    Dim usecache2 As Boolean = False
                    If parameterCount > 7 Then
                        usecache2 = PBS.fnTrue(rp(7))
                    End If
                    Dim usematrix2 As Boolean = False
                    If parameterCount > 8 Then
                        usematrix2 = PBS.fnTrue(rp(8))
                    End If
                    MyResult = GetCustomerPricingDX(respfieldnames, companyname, requestname, usecache, usematrix, outinfofields, usecache2, usematrix2, False)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Three text arguments are passed through, with the field names first and the
                ' company value second.
                Case "getcustomerrefpricingdx" 'v1.25
                    respfieldnames = rp(1)
                    companyname = rp(2)
                    requestname = rp(3)
                    MyResult = GetCustomerRefPricingDX(respfieldnames, companyname, requestname)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The row number is assigned from text straight into an Integer, so "12" becomes
                ' 12, "12.5" becomes 12 by round-half-to-even, and a non-numeric value raises an
                ' exception that the Catch reports as "!setpricefrommatrix:" followed by the
                ' message. The eleven price arguments after it stay as text.
                Case "setpricefrommatrix" 'v1.25
                    companyname = rp(1)
                    Dim row As Integer = rp(2)
                    suppliercode = rp(3)
                    Dim Buy As String = rp(4)
                    Dim Sell As String = rp(5)
                    Dim Buy1 As String = rp(6)
                    Dim Buy2 As String = rp(7)
                    Dim Buy3 As String = rp(8)
                    Dim Sell1 As String = rp(9)
                    Dim Sell2 As String = rp(10)
                    Dim Sell3 As String = rp(11)
                    Dim CalcBuy As String = rp(12)
                    MyResult = SetPricefromMatrix(companyname, row, suppliercode, Buy, Sell, Buy1, Buy2, Buy3, Sell1, Sell2, Sell3, CalcBuy)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Fourteen arguments are required. The row follows the same direct text-to-Integer
                ' conversion as setpricefrommatrix, and the seven flags from the eighth position
                ' onward each go through PBS.fnTrue.
                Case "applyfutureprices" 'v1.25
                    companyname = rp(1)
                    Dim row As Integer = rp(2)
                    suppliercode = rp(3)
                    Dim Buy As String = rp(4)
                    Dim Sell As String = rp(5)
                    Dim Buy1 As String = rp(6)
                    Dim Buy2 As String = rp(7)
                    Dim CopySRP As Boolean = PBS.fnTrue(rp(8))
                    Dim CommitFuture As Boolean = PBS.fnTrue(rp(9))
                    Dim updatediscounts As Boolean = PBS.fnTrue(rp(10))
                    Dim buyonly As Boolean = PBS.fnTrue(rp(11))
                    Dim manualiscalc As Boolean = PBS.fnTrue(rp(12))
                    Dim pricelevels As Boolean = PBS.fnTrue(rp(13))
                    Dim onlynewpricingformat As Boolean = PBS.fnTrue(rp(14))
                    MyResult = ApplyFuturePrices(companyname, row, suppliercode, Buy, Sell, Buy1, Buy2, CopySRP, CommitFuture, updatediscounts, buyonly, manualiscalc, pricelevels, onlynewpricingformat)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The search string and the two price limits are optional; the limits are parsed
                ' with Val and default to 0 when absent.
                Case "repriceproducts" 'v1.25
                    companyname = rp(1)
                    suppliercode = rp(2)
                    Dim catcode2 As String = rp(3)
                    Dim attributes As String = rp(4)
                    Dim searchstring As String = ""
                    Dim minsearchprice As Double = 0
                    Dim maxsearchprice As Double = 0
                    If parameterCount > 5 Then searchstring = rp(5)
                    If parameterCount > 6 Then minsearchprice = Val(rp(6))
                    If parameterCount > 7 Then maxsearchprice = Val(rp(7))
                    MyResult = repriceProducts(companyname, suppliercode, catcode2, attributes, searchstring, minsearchprice, maxsearchprice)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The third argument travels in the shared productname local, but the existing
                ' note says it is a percentage; it is passed unchanged to updatePercPriceChange.
                Case "updatepercpricechangedx" 'v1.25
                    companyname = rp(1)
                    datatype = rp(2)
                    productname = rp(3) 'percentage change
                    supplier = rp(4)
                    MyResult = updatePercPriceChange(companyname, datatype, productname, supplier)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The table name is kept in a block-local variable and the field list in the
                ' shared respfieldnames local.
                Case "updatebulkchangedx" 'v1.24
                    companyname = rp(1)
                    Dim resptablename As String = rp(2)
                    respfieldnames = rp(3)
                    MyResult = updateBulkChange(companyname, resptablename, respfieldnames)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The create flag is the only conversion; the part number is passed as text.
                Case "addpartnumber" 'v1.23
                    companyname = rp(1)
                    Dim partnumber As String = rp(2)
                    create = PBS.fnTrue(rp(3))
                    MyResult = addPartNumber(companyname, partnumber, create)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The customer code is passed with the company value to deleteCustomer.
                Case "deletecustomer" 'v1.22
                    companyname = rp(1)
                    customercode = rp(2)
                    MyResult = deleteCustomer(companyname, customercode)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Same layout as deletecustomer, calling deleteSupplier.
                Case "deletesupplier" 'v1.22
                    companyname = rp(1)
                    suppliercode = rp(2)
                    MyResult = deleteSupplier(companyname, suppliercode)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Same layout as deletecustomer, calling deleteProduct.
                Case "deleteproduct" 'v1.22
                    companyname = rp(1)
                    productcode = rp(2)
                    MyResult = deleteProduct(companyname, productcode)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The company value sits in the third position here. A value of exactly "p" is
                ' replaced by the default folder path before use; any other value, including "",
                ' is kept as it is.
                Case "updatetransactiondx" 'v1.7
                    myinstring = rp(1)
                    fromfield = rp(2) 'Fieldnames
                    companyname = rp(3)
                    If companyname = "p" Then companyname = "c:\pbsvb"
                    ' The two replacements turn every ^ into & and every ` into <, so text sent as
                    ' "a^b`c" reaches UpdateTransactionDX as "a&b<c". The order does not matter,
                    ' since neither replacement produces the other's search character.
                    myinstring = myinstring.Replace("^", "&") 'v1.9.3
                    myinstring = myinstring.Replace("`", "<") 'v1.9.3
                    Dim seriesname As String = ""
                    ' The series name is optional, and when present it gets the same two character
                    ' replacements as the main string.
                    If parameterCount > 4 Then
                        seriesname = rp(4) 'v1.8
                        seriesname = seriesname.Replace("^", "&") 'v1.9.3
                        seriesname = seriesname.Replace("`", "<") 'v1.9.3
                    End If
                    MyResult = UpdateTransactionDX(myinstring, fromfield, companyname, seriesname)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The revision and file list are passed as text to createAppCacheManifest.
                Case "createappcachemanifest" 'v V2.2.8.2
                    Dim revision As String = rp(1)
                    Dim filelist As String = rp(2)
                    MyResult = createAppCacheManifest(revision, filelist)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The connection value is the fourth argument here and gets the same "p" default
                ' as updatetransactiondx. The fifth is passed as text, not converted to a Boolean.
                Case "updatetablesdx" 'v1.7
                    myinstring = rp(1)
                    statusfield = rp(2) 'table type (Array name 
                    tablename = rp(3) 'Autokey
                    companyname = rp(4) 'path or connectionstr
                    If companyname = "p" Then companyname = "c:\pbsvb"
                    respfieldnames = rp(5) 'true/false : return accepted types (filenames) with client specific filename
                    MyResult = UpdateTablesDX(myinstring, statusfield, tablename, companyname, respfieldnames)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The connection value is the second argument, with the same "p" default.
                Case "updatepartlistdx" 'v1.7
                    myinstring = rp(1)
                    companyname = rp(2) 'path or connectionstr
                    If companyname = "p" Then companyname = "c:\pbsvb"
                    MyResult = UpdatePartListDX(myinstring, companyname)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Only the company value and data type are passed.
                Case "assignnextbarcode" 'v2.0.1.6
                    companyname = rp(1)
                    datatype = rp(2)
                    MyResult = assignNextBarcode(companyname, datatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The class name and field list are passed as text.
                Case "getpartscatalogdatadx" 'v1.9.3
                    Dim classname As String = rp(1)
                    respfieldnames = rp(2)
                    MyResult = getPartsCatalogData(classname, respfieldnames)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Only a class name is read.
                Case "getwebdata" 'v1.9.4
                    Dim classname As String = rp(1)
                    MyResult = getWebData(classname)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Only a report name is read and passed to getRDLFile.
                Case "getrdlfile" 'v2.0.2.6
                    Dim respname As String = rp(1)
                    MyResult = getRDLFile(respname)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Only a folder name is read and passed to getRDLFileList.
                Case "getrdlfilelist" 'v2.0.2.6
                    Dim foldername As String = rp(1)
                    MyResult = getRDLFileList(foldername)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' singlefolder defaults to True, unlike most optional flags in this method, so it
                ' must be sent explicitly as a false value to change it.
                Case "getfilelist" 'v2.0.3.0
                    Dim companyname2 As String = rp(1)
                    fieldcaption = rp(2) 'folder
                    Dim singlefolder As Boolean = True
                    If parameterCount > 3 Then singlefolder = PBS.fnTrue(rp(3))
                    MyResult = getFileList(companyname2, fieldcaption, singlefolder)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The path and the file list are passed as text; how the list is split is decided
                ' by deleteFiles.
                Case "deletefiles" 'v2.0.3.0
                    Dim path As String = rp(1)
                    Dim files As String = rp(2)
                    MyResult = deleteFiles(path, files)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The file content arrives as the third argument in text form and is passed
                ' unchanged to uploadFile.
                Case "uploadfile" 'v2.0.3.0
                    Dim path As String = rp(1)
                    Dim filename As String = rp(2)
                    Dim filedata As String = rp(3)
                    MyResult = uploadFile(path, filename, filedata)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The path and file name are passed to downloadFile, and its result string is
                ' returned.
                Case "downloadfile" 'v2.0.3.7
                    Dim path As String = rp(1)
                    Dim filename As String = rp(2)
                    MyResult = downloadFile(path, filename)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Here both "p" and an empty string select the default folder and the default
                ' database file name, so a caller may leave those two positions blank.
                Case "getfieldsdx"
                    tablename = rp(1)
                    companyname = rp(2)
                    dbtype = rp(3)
                    If companyname = "p" Or companyname = "" Then companyname = "c:\pbsvb"
                    If dbtype = "p" Or dbtype = "" Then dbtype = "pbs.mdb"
                    MyResult = GetFieldsSQLDX(tablename, companyname, dbtype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The company value gets the same "p"-or-empty default as getfieldsdx; no database
                ' name is read.
                Case "checkformuladx"
                    tablename = rp(1)
                    companyname = rp(2)
                    If companyname = "p" Or companyname = "" Then companyname = "c:\pbsvb"
                    MyResult = checkFormula(tablename, companyname)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Same defaults as getfieldsdx, with the table name held in a block-local
                ' variable.
                Case "gettablefieldsdx" 'v2.1.9.6
                    Dim xtablename As String = rp(1)
                    companyname = rp(2)
                    dbtype = rp(3)
                    If companyname = "p" Or companyname = "" Then companyname = "c:\pbsvb"
                    If dbtype = "p" Or dbtype = "" Then dbtype = "pbs.mdb"
                    MyResult = GetTableFieldsDX(xtablename, companyname, dbtype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Same defaults as getfieldsdx, calling CreateTableCommand.
                Case "createtablecommand"
                    tablename = rp(1)
                    companyname = rp(2)
                    dbtype = rp(3)
                    If companyname = "p" Or companyname = "" Then companyname = "c:\pbsvb"
                    If dbtype = "p" Or dbtype = "" Then dbtype = "pbs.mdb"
                    MyResult = CreateTableCommand(tablename, companyname, dbtype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The short database codes are expanded first: "p" or "" gives "pbs.mdb", "o"
                ' gives "pbo.mdb" and "r" gives "pbsref.mdb". The checks run in that order, so an
                ' expanded name already ends in ".mdb" by the time of the next test.
                Case "getdx"
                    tablename = rp(1)
                    companyname = rp(2)
                    dbtype = rp(3)
                    If dbtype = "p" Or dbtype = "" Then dbtype = "pbs.mdb"
                    If dbtype = "o" Then dbtype = "pbo.mdb"
                    If dbtype = "r" Then dbtype = "pbsref.mdb"
                    ' A name containing neither ".mdb" nor ".old" gets ".mdb" appended, so "stock"
                    ' becomes "stock.mdb" while "pbs.old" and "Stock.MDB" are left alone because
                    ' the test lowercases first.
                    If InStr(LCase(dbtype), ".mdb") = 0 And InStr(LCase(dbtype), ".old") = 0 Then dbtype = dbtype & ".mdb"
                    If companyname = "p" Then companyname = "c:\pbsvb"
                    MyResult = GetDX(tablename, companyname, dbtype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Runs the same database-name normalisation as getdx, then passes only the table
                ' name and company value to GetSQLPDX.
                Case "getpdx"
                    tablename = rp(1)
                    companyname = rp(2)
                    dbtype = rp(3)
                    If dbtype = "p" Or dbtype = "" Then dbtype = "pbs.mdb"
                    If dbtype = "o" Then dbtype = "pbo.mdb"
                    If dbtype = "r" Then dbtype = "pbsref.mdb"
                    If InStr(LCase(dbtype), ".mdb") = 0 And InStr(LCase(dbtype), ".old") = 0 Then dbtype = dbtype & ".mdb"
                    If companyname = "p" Then companyname = "c:\pbsvb"
                    MyResult = GetSQLPDX(tablename, companyname)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The fix flag comes third and the company value fourth, after the two part
                ' numbers.
                Case "changepartnumber"
                    Dim sourcepart As String = rp(1)
                    Dim destpart As String = rp(2)
                    Dim fixcode As Boolean = PBS.fnTrue(rp(3))
                    companyname = rp(4)
                    MyResult = changePartNumber(sourcepart, destpart, fixcode, companyname)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Same layout as changepartnumber, for customer codes.
                Case "changecustcode"
                    Dim sourcecust As String = rp(1)
                    Dim destcust As String = rp(2)
                    Dim fixcode As Boolean = PBS.fnTrue(rp(3))
                    companyname = rp(4)
                    MyResult = changeCustCode(sourcecust, destcust, fixcode, companyname)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Here the company value comes first. The customer and fix flags go through
                ' PBS.fnTrue, and the caption and pricing table name are passed as text.
                Case "changesuppcode" 'v1.25
                    companyname = rp(1)
                    Dim sourcecode As String = rp(2)
                    Dim destcode As String = rp(3)
                    Dim customer As Boolean = PBS.fnTrue(rp(4))
                    Dim fixcode As Boolean = PBS.fnTrue(rp(5))
                    Dim caption As String = rp(6)
                    Dim pricingtablename As String = rp(7)
                    MyResult = changeSuppCode(companyname, sourcecode, destcode, customer, fixcode, caption, pricingtablename)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Uses the same database-name normalisation and "p" company default as getdx. Five
                ' trailing arguments may follow, each tested against parameterCount; archivedays
                ' and usecache are the ones forwarded to GetPBSDataSQLDX.
                Case "getpbsdatadx" '(v2.0.4.9 - <=1.9.2) 
                    Dim sw As New Stopwatch
                    sw.Start()
                    tablename = rp(1)
                    companyname = rp(2)
                    dbtype = rp(3)
                    If dbtype = "p" Or dbtype = "" Then dbtype = "pbs.mdb"
                    If dbtype = "o" Then dbtype = "pbo.mdb"
                    If dbtype = "r" Then dbtype = "pbsref.mdb"
                    If InStr(LCase(dbtype), ".mdb") = 0 And InStr(LCase(dbtype), ".old") = 0 Then dbtype = dbtype & ".mdb"
                    If companyname = "p" Then companyname = "c:\pbsvb"
                    Dim respfieldnames2 As String = ""
                    Dim usecache As Boolean = False
                    Dim archivedays As Integer = 0
                    Dim findcode As String = ""
                    Dim index As String = ""
                    Dim getstatus As Boolean = False
                    If parameterCount > 4 Then
                        archivedays = Val(rp(4))
                    End If
                    If parameterCount > 5 Then
                        usecache = PBS.fnTrue(rp(5))
                    End If
                    If parameterCount > 6 Then
                        findcode = Trim(rp(6))
                    End If
                    If parameterCount > 7 Then
                        index = Trim(rp(7))
                    End If
                    If parameterCount > 8 Then
                        getstatus = PBS.fnTrue(rp(8))
                    End If
                    MyResult = GetPBSDataSQLDX(tablename, companyname, dbtype, archivedays, usecache)
                    sw.Stop()
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The condition gets the same ^ to & and ` to < replacement as updatetransactiondx
                ' before reaching GetXDX, while the replacement strings in the fourth and fifth
                ' positions are passed unchanged.
                Case "getxdx"
                    Dim condition As String = rp(1)
                    condition = condition.Replace("^", "&") 'v1.9.1
                    condition = condition.Replace("`", "<") 'v1.9.4
                    dbtype = rp(2)
                    Dim conditionfield As String = rp(3)
                    Dim replstring As String = rp(4)
                    Dim replwstring As String = rp(5)
                    MyResult = GetXDX(condition, dbtype, conditionfield, replstring, replwstring)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Six arguments are passed as text; the month bounds are not converted here.
                Case "getdatabymonthdx"
                    tablename = rp(1)
                    companyname = rp(2)
                    xdata = rp(3)
                    xstocks = rp(4)
                    firstmonth = rp(5)
                    lastmonth = rp(6)
                    MyResult = GetDataByMonthDX(tablename, companyname, xdata, xstocks, firstmonth, lastmonth)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Normalises the database name as in getdx and reads an optional condition and
                ' cache flag, then calls UpdatePBSDataSQLDX with the input string, field list and
                ' table name.
                Case "updatepbsdatadx"
                    myinstring = rp(1)
                    'v V2.2.8.0
                    fromfield = rp(2)
                    Dim xtablename As String = rp(3)
                    dbtype = rp(4)
                    If dbtype = "p" Or dbtype = "" Then dbtype = "pbs.mdb"
                    If dbtype = "o" Then dbtype = "pbo.mdb"
                    If dbtype = "r" Then dbtype = "pbsref.mdb"
                    If InStr(LCase(dbtype), ".mdb") = 0 And InStr(LCase(dbtype), ".old") = 0 Then dbtype = dbtype & ".mdb"
                    Dim Condition As String = ""
                    If parameterCount > 5 Then 'v V2.2.8.0
                        Condition = Trim(rp(5))
                    End If
                    Dim usecache As Boolean = False
                    If parameterCount > 6 Then
                        usecache = PBS.fnTrue(rp(6))
                    End If
                    MyResult = UpdatePBSDataSQLDX(myinstring, fromfield, xtablename)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function

                ' Two names reach the same code. The condition and cache flag are optional, and
                ' unlike updatepbsdatadx the database name is passed as received, without the
                ' short-code expansion.
                Case "updatepbsdatacdx", "updatecdx"
                    myinstring = rp(1)
                    'v V2.2.8.0
                    fromfield = rp(2)
                    tablename = rp(3)
                    dbtype = rp(4)
                    Dim Condition2 As String = ""
                    If parameterCount > 5 Then 'v V2.2.8.0
                        Condition2 = Trim(rp(5))
                    End If
                    Dim usecache As Boolean = False
                    If parameterCount > 6 Then
                        usecache = PBS.fnTrue(rp(6))
                    End If
                    MyResult = UpdatePBSDataCDX(myinstring, fromfield, tablename, dbtype, Condition2, usecache)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The three arguments go to NextNumberSeriesSQL unchanged.
                Case "getnextnumberseriesdx"
                    tablename = rp(1)
                    seriescode = rp(2)
                    dbtype = rp(3)
                    MyResult = NextNumberSeriesSQL(tablename, seriescode, dbtype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The flag in the second position goes through PBS.fnTrue.
                Case "getnextcustcode"
                    dbtype = rp(1)
                    Dim nextcode As Boolean = PBS.fnTrue(rp(2))
                    MyResult = getNextCustCode(dbtype, nextcode)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Same layout as getnextcustcode, calling getNextSupplierCode.
                Case "getnextsuppliercode"
                    dbtype = rp(1)
                    Dim nextcode As Boolean = PBS.fnTrue(rp(2))
                    MyResult = getNextSupplierCode(dbtype, nextcode)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The order code, series code and database value are passed as text to
                ' GenerateSupplierOrder.
                Case "generateorderdx"
                    Dim ordercode As String = rp(1)
                    seriescode = rp(2)
                    dbtype = rp(3)
                    MyResult = GenerateSupplierOrder(ordercode, seriescode, dbtype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Four text arguments are passed to GenerateBranchTransfer in the order received.
                Case "generatebranchtransferdx"
                    Dim branchfrom As String = rp(1)
                    Dim destination As String = rp(2)
                    Dim brstock As String = rp(3)
                    dbtype = rp(4)
                    MyResult = GenerateBranchTransfer(branchfrom, destination, brstock, dbtype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The supplier code travels in the shared suppliercode local; all three arguments
                ' are passed as text.
                Case "generateminmaxlevelsdx"
                    suppliercode = rp(1)
                    seriescode = rp(2)
                    dbtype = rp(3)
                    MyResult = GenerateMinMaxLevels(suppliercode, seriescode, dbtype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The two date values are assigned from text straight into Integers, so a
                ' non-numeric value raises an exception that ends in the Catch. Twelve arguments
                ' are required; only the index value is optional, and the database name and
                ' company value get the same normalisation as getdx.
                Case "getproductdatadx"
                    Dim spart As String = rp(1)
                    Dim fpart As String = rp(2)
                    Dim nextsdate As Integer = rp(3)
                    Dim nextfdate As Integer = rp(4)
                    companyname = rp(5)
                    dbtype = rp(6)
                    If dbtype = "p" Or dbtype = "" Then dbtype = "pbs.mdb"
                    If dbtype = "o" Then dbtype = "pbo.mdb"
                    If dbtype = "r" Then dbtype = "pbsref.mdb"
                    If InStr(LCase(dbtype), ".mdb") = 0 And InStr(LCase(dbtype), ".old") = 0 Then dbtype = dbtype & ".mdb"
                    If companyname = "p" Then companyname = "c:\pbsvb"
                    Dim Mysourcefields As String = Trim(rp(7))
                    Dim priceformat As Boolean = PBS.fnTrue(rp(8))
                    Dim AddExtFiles As Boolean = PBS.fnTrue(rp(9))
                    Dim applycriteria As Boolean = PBS.fnTrue(rp(10))
                    Dim Criteriafields As String = Trim(rp(11))
                    Dim Criteriavalues As String = Trim(rp(12))
                    Dim indexvalue As String = ""
                    If parameterCount > 13 Then
                        indexvalue = Trim(rp(13))
                    End If
                    Dim sw1 As New Stopwatch
                    sw1.Start()
                    ' A request of the form {"getproductdatadx", "A", "Z", "0", "0", "p", "", ...}
                    ' reaches GetProductDataSQLDX with the default folder as company and "pbs.mdb"
                    ' as database.
                    MyResult = GetProductDataSQLDX(spart, fpart, nextsdate, nextfdate, companyname, dbtype, Mysourcefields, priceformat, AddExtFiles, applycriteria,
                                                   Criteriafields, Criteriavalues, indexvalue)
                    sw1.Stop()
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Same date conversions and normalisation as getproductdatadx, with source and
                ' destination field lists in the seventh and eighth positions.
                Case "getcustomerdatadx"
                    Dim spart As String = rp(1)
                    Dim fpart As String = rp(2)
                    Dim nextsdate As Integer = rp(3)
                    Dim nextfdate As Integer = rp(4)
                    companyname = rp(5)
                    dbtype = rp(6)
                    If dbtype = "p" Or dbtype = "" Then dbtype = "pbs.mdb"
                    If dbtype = "o" Then dbtype = "pbo.mdb"
                    If dbtype = "r" Then dbtype = "pbsref.mdb"
                    If InStr(LCase(dbtype), ".mdb") = 0 And InStr(LCase(dbtype), ".old") = 0 Then dbtype = dbtype & ".mdb"
                    If companyname = "p" Then companyname = "c:\pbsvb"
                    Dim Mysourcefields As String = Trim(rp(7))
                    Dim MydestinationFields As String = Trim(rp(8))
                    Dim indexvalue As String = ""
                    If rp.Length > 9 Then
                        indexvalue = Trim(rp(9))
                    End If
                    MyResult = GetCustomerDataSQLDX(spart, fpart, nextsdate, nextfdate, companyname, dbtype, Mysourcefields, MydestinationFields)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Same layout as getcustomerdatadx without the optional index value, calling
                ' GetSupplierDataSQLDX.
                Case "getsupplierdatadx"
                    Dim spart As String = rp(1)
                    Dim fpart As String = rp(2)
                    Dim nextsdate As Integer = rp(3)
                    Dim nextfdate As Integer = rp(4)
                    companyname = rp(5)
                    dbtype = rp(6)
                    If dbtype = "p" Or dbtype = "" Then dbtype = "pbs.mdb"
                    If dbtype = "o" Then dbtype = "pbo.mdb"
                    If dbtype = "r" Then dbtype = "pbsref.mdb"
                    If InStr(LCase(dbtype), ".mdb") = 0 And InStr(LCase(dbtype), ".old") = 0 Then dbtype = dbtype & ".mdb"
                    If companyname = "p" Then companyname = "c:\pbsvb"
                    Dim Mysourcefields As String = Trim(rp(7))
                    Dim MydestinationFields As String = Trim(rp(8))
                    MyResult = GetSupplierDataSQLDX(spart, fpart, nextsdate, nextfdate, companyname, dbtype, Mysourcefields, MydestinationFields)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Normalises the database name, then calls UpdatePBSDataSQLDX with the input
                ' string, field list and table name.
                Case "updatepdx"
                    myinstring = rp(1)
                    fromfield = rp(2)
                    tablename = rp(3)
                    dbtype = rp(4)
                    If dbtype = "p" Or dbtype = "" Then dbtype = "pbs.mdb"
                    If dbtype = "o" Then dbtype = "pbo.mdb"
                    If dbtype = "r" Then dbtype = "pbsref.mdb"
                    If InStr(LCase(dbtype), ".mdb") = 0 And InStr(LCase(dbtype), ".old") = 0 Then dbtype = dbtype & ".mdb"
                    MyResult = UpdatePBSDataSQLDX(myinstring, fromfield, tablename)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The field lookup only runs when the company value is not an SQL connection;
                ' otherwise MyResult keeps its initial "" and the caller receives an empty string.
                Case "getpbsfield"
                    companyname = rp(1)
                    tablename = rp(2)
                    Dim pfield As String = rp(3)
                    Dim key As String = rp(4)
                    field = rp(5)
                    Dim defaultvalue As String = rp(6)
                    If Not PBS.isSQLConnection(companyname, "") Then
                        MyResult = GetPBSField(companyname, tablename, pfield, key, field, defaultvalue) 'v1.3.6 added pfield
                    End If
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Same file-only rule as getpbsfield: for an SQL connection value nothing is
                ' updated and "" is returned.
                Case "updatepbsfield"
                    companyname = rp(1)
                    tablename = rp(2)
                    field = rp(3)
                    value = rp(4)
                    requestname = rp(5)
                    Dim setcreate As String = rp(6)
                    Dim setaccess As String = rp(7)
                    If Not PBS.isSQLConnection(companyname, "") Then
                        MyResult = UpdatePBSField(companyname, tablename, field, value, requestname, setcreate, setaccess)
                    End If
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Same file-only rule as getpbsfield; the create and access values are passed as
                ' text.
                Case "deletepbsfield"
                    companyname = rp(1)
                    tablename = rp(2)
                    requestname = rp(3)
                    Dim setcreate As String = rp(4)
                    Dim setaccess As String = rp(5)
                    If Not PBS.isSQLConnection(companyname, "") Then
                        MyResult = DeletePBSField(companyname, tablename, requestname, setcreate, setaccess)
                    End If
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Same file-only rule as getpbsfield, with seven arguments passed as text.
                Case "updatekeyvalues"
                    companyname = rp(1)
                    tablename = rp(2)
                    Dim keyvalue As String = rp(3)
                    keyname = rp(4)
                    respfieldnames = rp(5)
                    Dim values As String = rp(6)
                    Dim opname As String = rp(7)
                    If Not PBS.isSQLConnection(companyname, "") Then
                        MyResult = UpdateKeyValues(companyname, tablename, keyvalue, keyname, respfieldnames, values, opname)
                    End If
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Unlike the neighbouring report Cases, this one has both variants: GetMyRptSQL
                ' for an SQL connection value and GetMyRpt otherwise.
                Case "getmyrpt"
                    companyname = rp(1)
                    tablename = rp(2)
                    Dim reportname As String = rp(3)
                    keyname = rp(4)
                    If Not PBS.isSQLConnection(companyname, "") Then
                        MyResult = GetMyRpt(companyname, tablename, reportname, keyname)
                    Else
                        MyResult = GetMyRptSQL(companyname, tablename, reportname, keyname)
                    End If
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Only the file-based UpdateMyRpt exists here, so an SQL connection value yields
                ' "".
                Case "updatemyrpt"
                    companyname = rp(1)
                    tablename = rp(2)
                    Dim reportname As String = rp(3)
                    Dim replist As String = rp(4)
                    keyname = rp(5)
                    tfield = rp(6)
                    If Not PBS.isSQLConnection(companyname, "") Then
                        MyResult = UpdateMyRpt(companyname, tablename, reportname, replist, keyname, tfield)
                    End If
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Only the file-based DeleteMyRpt exists here, so an SQL connection value yields
                ' "".
                Case "deletemyrpt"
                    companyname = rp(1)
                    tablename = rp(2)
                    requestname = rp(3)
                    keyname = rp(4)
                    If Not PBS.isSQLConnection(companyname, "") Then
                        MyResult = DeleteMyRpt(companyname, tablename, requestname, keyname)
                    End If
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The database name is normalised as in getdx; the company value is passed without
                ' the "p" default.
                Case "updatereportdx"
                    myinstring = rp(1)
                    Dim resptablename As String = rp(2)
                    companyname = rp(3)
                    dbtype = rp(4)
                    If dbtype = "p" Or dbtype = "" Then dbtype = "pbs.mdb"
                    If dbtype = "o" Then dbtype = "pbo.mdb"
                    If dbtype = "r" Then dbtype = "pbsref.mdb"
                    If InStr(LCase(dbtype), ".mdb") = 0 And InStr(LCase(dbtype), ".old") = 0 Then dbtype = dbtype & ".mdb"
                    MyResult = UpdateReportDX(myinstring, resptablename, companyname, dbtype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The database name is normalised as in getdx. The field list and no-insert flag
                ' are optional and default to "" and False, and the last argument of UpdateSQL is
                ' always "".
                Case "updatesql" 'sQL Statement
                    Dim SQLstatement As String = rp(1)
                    companyname = rp(2)
                    dbtype = rp(3)
                    If dbtype = "p" Or dbtype = "" Then dbtype = "pbs.mdb"
                    If dbtype = "o" Then dbtype = "pbo.mdb"
                    If dbtype = "r" Then dbtype = "pbsref.mdb"
                    If InStr(LCase(dbtype), ".mdb") = 0 And InStr(LCase(dbtype), ".old") = 0 Then dbtype = dbtype & ".mdb"
                    Dim respfieldnames2 As String = ""
                    Dim noinsert2 As Boolean = False
                    If parameterCount > 4 Then
                        respfieldnames2 = rp(4)
                    End If
                    If parameterCount > 5 Then
                        noinsert2 = PBS.fnTrue(rp(5))
                    End If
                    MyResult = UpdateSQL(SQLstatement, companyname, dbtype, respfieldnames2, noinsert2, "")
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Same argument handling as updatesql, calling updateRemoteSQL.
                Case "updateremotesql" 'sQL Statement
                    Dim SQLstatement As String = rp(1)
                    companyname = rp(2)
                    dbtype = rp(3)
                    If dbtype = "p" Or dbtype = "" Then dbtype = "pbs.mdb"
                    If dbtype = "o" Then dbtype = "pbo.mdb"
                    If dbtype = "r" Then dbtype = "pbsref.mdb"
                    If InStr(LCase(dbtype), ".mdb") = 0 And InStr(LCase(dbtype), ".old") = 0 Then dbtype = dbtype & ".mdb"
                    Dim respfieldnames2 As String = ""
                    Dim noinsert2 As Boolean = False
                    If parameterCount > 4 Then
                        respfieldnames2 = rp(4)
                    End If
                    If parameterCount > 5 Then
                        noinsert2 = PBS.fnTrue(rp(5))
                    End If
                    MyResult = updateRemoteSQL(SQLstatement, companyname, dbtype, respfieldnames2, noinsert2, "")
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The table name is optional in the fifth position and defaults to "".
                Case "insertdatasql" 'sQL Statement
                    respfieldnames = rp(1) 'fields
                    Dim fieldvalues As String = rp(2) 'values
                    companyname = rp(3)
                    dbtype = rp(4)
                    Dim tablename2 As String = ""
                    If parameterCount > 5 Then tablename2 = rp(5)
                    MyResult = InsertDataSQL(respfieldnames, fieldvalues, companyname, dbtype, tablename2)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The first argument is the data type and the company value comes second, both
                ' passed as text.
                Case "rebalanceproducts" 'V1.8
                    datatype = rp(1) 'filename
                    companyname = rp(2)
                    MyResult = RebalanceProducts(datatype, companyname)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The table name comes first and the company value second.
                Case "calcproductreconciliation" 'V2.0.6.6
                    Dim tablename2 As String = rp(1) 'filename
                    companyname = rp(2)
                    MyResult = CalcProductReconciliation(tablename2, companyname)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The request name and the called method differ: this Case calls emailID with six
                ' text arguments.
                Case "emaildx" 'V2.2.0.0
                    Dim tablename2 As String = rp(1) 'subject
                    Dim respfieldnames2 As String = rp(2) 'body
                    companyname = rp(3) 'connection
                    Dim mailfrom As String = rp(4)
                    Dim mailto As String = rp(5)
                    Dim smtpserver As String = rp(6)
                    MyResult = emailID(tablename2, respfieldnames2, companyname, mailfrom, mailto, smtpserver)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Same normalisation of database name and company value as getdx, calling GetCDX.
                Case "getcdx" 'V1.8
                    tablename = rp(1) 'filename
                    companyname = rp(2)
                    dbtype = rp(3)
                    If dbtype = "p" Or dbtype = "" Then dbtype = "pbs.mdb"
                    If dbtype = "o" Then dbtype = "pbo.mdb"
                    If dbtype = "r" Then dbtype = "pbsref.mdb"
                    If InStr(LCase(dbtype), ".mdb") = 0 And InStr(LCase(dbtype), ".old") = 0 Then dbtype = dbtype & ".mdb"
                    If companyname = "p" Then companyname = "c:\pbsvb"
                    MyResult = GetCDX(tablename, companyname, dbtype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Normalises the database name with a test for ".mdb" only, so "x.old" becomes
                ' "x.old.mdb" here although getdx would keep it. When the company value is an SQL
                ' connection, the database name and the two password arguments are not passed on,
                ' and GetSQLPDX is called instead.
                Case "getpolpartsdx"
                    tablename = rp(1)
                    companyname = rp(2)
                    dbtype = rp(3)
                    If dbtype = "p" Or dbtype = "" Then dbtype = "pbs.mdb"
                    If dbtype = "o" Then dbtype = "pbo.mdb"
                    If dbtype = "r" Then dbtype = "pbsref.mdb"
                    If InStr(LCase(dbtype), ".mdb") = 0 Then dbtype = dbtype & ".mdb"
                    If companyname = "p" Then companyname = "c:\pbsvb"
                    Dim passw1 As String = rp(4)
                    Dim passw2 As String = rp(5)
                    If Not PBS.isSQLConnection(companyname, "") Then
                        MyResult = GetPOLPartsDX(tablename, companyname, dbtype, passw1, passw2)
                    Else
                        MyResult = GetSQLPDX(tablename, companyname)
                    End If
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Same ".mdb"-only normalisation as getpolpartsdx; an SQL connection value routes
                ' to GetSQLPDX instead of GetUserCDX.
                Case "getusercdx" 'V1.8
                    tablename = rp(1)
                    companyname = rp(2)
                    dbtype = rp(3)
                    If dbtype = "p" Or dbtype = "" Then dbtype = "pbs.mdb"
                    If dbtype = "o" Then dbtype = "pbo.mdb"
                    If dbtype = "r" Then dbtype = "pbsref.mdb"
                    If InStr(LCase(dbtype), ".mdb") = 0 Then dbtype = dbtype & ".mdb"
                    If companyname = "p" Then companyname = "c:\pbsvb"
                    If Not PBS.isSQLConnection(companyname, "") Then
                        MyResult = GetUserCDX(tablename, companyname, dbtype)
                    Else
                        MyResult = GetSQLPDX(tablename, companyname)
                    End If
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The period-end flag is computed from PBS.fnTrue and fix takes the text form of
                ' Val of the eighth argument. The "p" default is applied to the company value only
                ' after the other values are read, which does not change them.
                Case "getcatalogcdx"
                    tablename = rp(1)
                    companyname = rp(2)
                    dbtype = rp(3)
                    fieldcaption = rp(4)
                    catcode = rp(5)
                    nextperiod = Val(rp(6))
                    If PBS.fnTrue(rp(7)) Then periodend = True Else periodend = False
                    If companyname = "p" Then companyname = "c:\pbsvb"
                    ' For an eighth argument of "2" fix becomes "2", and for "" it becomes "0".
                    fix = Val(rp(8))
                    MyResult = GetCatalogCDX(tablename, companyname, dbtype, fieldcaption, catcode, nextperiod, periodend, fix)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Same layout and conversions as getcatalogcdx, calling GetCatalogRefCDX.
                Case "getcatalogrefcdx"
                    tablename = rp(1)
                    companyname = rp(2)
                    dbtype = rp(3)
                    fieldcaption = rp(4)
                    catcode = rp(5)
                    nextperiod = Val(rp(6))
                    If PBS.fnTrue(rp(7)) Then periodend = True Else periodend = False
                    If companyname = "p" Then companyname = "c:\pbsvb"
                    fix = Val(rp(8))
                    MyResult = GetCatalogRefCDX(tablename, companyname, dbtype, fieldcaption, catcode, nextperiod, periodend, fix)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                Case "getdx"
                    tablename = rp(1)
                    companyname = rp(2)
                    dbtype = rp(3)
                    If dbtype = "p" Or dbtype = "" Then dbtype = "pbs.mdb"
                    If dbtype = "o" Then dbtype = "pbo.mdb"
                    If dbtype = "r" Then dbtype = "pbsref.mdb"
                    If InStr(LCase(dbtype), ".mdb") = 0 And InStr(LCase(dbtype), ".old") = 0 Then dbtype = dbtype & ".mdb"
                    If companyname = "p" Then companyname = "c:\pbsvb"
                    MyResult = GetDX(tablename, companyname, dbtype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The first argument is an index name rather than a table name; the database name
                ' gets the same ".mdb"-only normalisation as getpolpartsdx.
                Case "getidx"
                    indexname = rp(1)
                    companyname = rp(2)
                    dbtype = rp(3)
                    If dbtype = "p" Or dbtype = "" Then dbtype = "pbs.mdb"
                    If dbtype = "o" Then dbtype = "pbo.mdb"
                    If dbtype = "r" Then dbtype = "pbsref.mdb"
                    If InStr(LCase(dbtype), ".mdb") = 0 Then dbtype = dbtype & ".mdb"
                    If companyname = "p" Then companyname = "c:\pbsvb"
                    MyResult = GetIDX(indexname, companyname, dbtype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Only the input string and company value are read, with the "p" default applied
                ' to the company value.
                Case "updatecustomerorderdx" 'v1.27
                    myinstring = rp(1)
                    companyname = rp(2)
                    If companyname = "p" Then companyname = "c:\pbsvb"
                    MyResult = UpdateCustomerOrderDX(myinstring, companyname)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Here the "p" default is applied to the third argument, held in datatype, rather
                ' than to the company value in the first.
                Case "getproductpricedx" 'v1.25
                    companyname = rp(1)
                    suppliercode = rp(2)
                    datatype = rp(3)
                    nextperiod = Val(rp(4))
                    catcode = rp(5)
                    If PBS.fnTrue(rp(6)) Then periodend = True Else periodend = False
                    fix = Val(rp(7))
                    If datatype = "p" Then datatype = "c:\pbsvb"
                    MyResult = GetProductPriceDX(companyname, suppliercode, datatype, nextperiod, catcode, periodend, fix)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Same layout and defaults as getproductpricedx, calling GetProductPriceRefDX.
                Case "getproductpricerefdx" 'v1.25
                    companyname = rp(1)
                    suppliercode = rp(2)
                    datatype = rp(3)
                    nextperiod = Val(rp(4))
                    catcode = rp(5)
                    If PBS.fnTrue(rp(6)) Then periodend = True Else periodend = False
                    fix = Val(rp(7))
                    If datatype = "p" Then datatype = "c:\pbsvb"
                    MyResult = GetProductPriceRefDX(companyname, suppliercode, datatype, nextperiod, catcode, periodend, fix)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Adds a header argument in the second position, shifting the rest of the
                ' getproductpricedx layout one place to the right.
                Case "getproductpricealtdx" 'v1.24
                    companyname = rp(1)
                    Dim repthd As String = rp(2)
                    suppliercode = rp(3)
                    datatype = rp(4)
                    nextperiod = Val(rp(5))
                    catcode = rp(6)
                    If PBS.fnTrue(rp(7)) Then periodend = True Else periodend = False
                    fix = Val(rp(8))
                    If datatype = "p" Then datatype = "c:\pbsvb"
                    MyResult = GetProductPriceAltDX(companyname, repthd, suppliercode, datatype, nextperiod, catcode, periodend, fix)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The existing note marks the third argument as a data type although it travels in
                ' suppliercode; the "p" default is applied to the fourth.
                Case "getproductsearchdx"
                    companyname = rp(1)
                    Dim searchstring As String = rp(2)
                    suppliercode = rp(3) 'datatype
                    datatype = rp(4)
                    nextperiod = Val(rp(5))
                    If datatype = "p" Then datatype = "c:\pbsvb"
                    MyResult = GetProductSearchDX(companyname, searchstring, suppliercode, datatype, nextperiod)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The three search flags are assigned from text straight into Booleans, so "True",
                ' "False" or a numeric text convert, while a value such as "yes" raises an
                ' exception that ends in the Catch. Twelve arguments are required.
                Case "getproductmultisearchdx" 'v1.24
                    Dim searchstring1 As String = rp(1)
                    Dim searchstring2 As String = rp(2)
                    Dim searchfirst As Boolean = rp(3)
                    Dim searchsecond As Boolean = rp(4)
                    Dim searchboth As Boolean = rp(5)
                    suppliercode = rp(6) 'datatype
                    datatype = rp(7)
                    nextperiod = Val(rp(8))
                    catcode = rp(9)
                    productname = rp(10)
                    If PBS.fnTrue(rp(11)) Then periodend = True Else periodend = False
                    fix = Val(rp(12))
                    If datatype = "p" Then datatype = "c:\pbsvb"
                    MyResult = GetProductMultiSearchDX(searchstring1, searchstring2, searchfirst, searchsecond, searchboth, suppliercode, datatype, nextperiod, catcode, productname, periodend, fix)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The function name and info-fields flag are optional; GetSpecificProductSQLDX
                ' always receives "" as its final argument from this Case.
                Case "getspecificproductdx" 'v1.27 added param for functional modification
                    Dim productcode2 As String = rp(1)
                    datatype = rp(2)
                    companyname = rp(3)
                    period = rp(4)
                    catcode = rp(5)
                    If PBS.fnTrue(rp(6)) Then periodend = True Else periodend = False
                    fix = Val(rp(7))
                    Dim applyfunc As String = ""
                    If parameterCount > 8 Then
                        applyfunc = rp(8)
                    End If
                    Dim outinfofields As Boolean = False
                    If parameterCount > 9 Then
                        outinfofields = PBS.fnTrue(rp(9))
                    End If
                    If companyname = "p" Then companyname = "c:\pbsvb"
                    MyResult = GetSpecificProductSQLDX(productcode2, datatype, companyname, period, catcode, periodend, fix, "")
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The optional function name reaches only the file-based
                ' GetSpecificProductPriceDX; for an SQL connection value GetSpecificProductSQLDX
                ' is called with "" in that place.
                Case "getspecificproductpricedx" 'v1.27 added param for functional modification
                    Dim productcode2 As String = rp(1)
                    datatype = rp(2)
                    companyname = rp(3)
                    period = rp(4)
                    catcode = rp(5)
                    If PBS.fnTrue(rp(6)) Then periodend = True Else periodend = False
                    fix = Val(rp(7))
                    If companyname = "p" Then companyname = "c:\pbsvb"
                    Dim applyfunc As String = ""
                    If parameterCount > 8 Then
                        applyfunc = rp(8)
                    End If
                    If Not PBS.isSQLConnection(companyname, "") Then
                        MyResult = GetSpecificProductPriceDX(productcode2, datatype, companyname, period, catcode, periodend, fix, applyfunc, False)
                    Else
                        MyResult = GetSpecificProductSQLDX(productcode2, datatype, companyname, period, catcode, periodend, fix, "")
                    End If

                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The input string and company value go to deleteOrderLinesDX, with no "p" default
                ' applied.
                Case "deleteorderlinesdx"
                    myinstring = rp(1)
                    companyname = rp(2)
                    MyResult = deleteOrderLinesDX(myinstring, companyname)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The expand flag is optional and defaults to False.
                Case "getstktransproductdx"
                    Dim productcode2 As String = rp(1)
                    datatype = rp(2)
                    companyname = rp(3)
                    If companyname = "p" Then companyname = "c:\pbsvb"
                    Dim expand As Boolean = False
                    If parameterCount > 4 Then expand = PBS.fnTrue(rp(4))
                    MyResult = GetStktransProductSQLDX(productcode2, datatype, companyname, expand)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The minimum markup is parsed with PBS.fnVal and three flags with PBS.fnTrue.
                ' Only the file-based method exists, so an SQL connection value yields "".
                Case "getgipricesdx" 'v1.12
                    Dim suppliercode2 As String = rp(1) 'param1 = suppliercode
                    Dim minmarkup As Double = PBS.fnVal(rp(2))
                    Dim accountname As String = rp(3)
                    Dim useqtydisc As Boolean = PBS.fnTrue(rp(4))
                    Dim usereplacement As Boolean = PBS.fnTrue(rp(5))
                    Dim ignoreqtylimit As Boolean = PBS.fnTrue(rp(6))
                    productname = rp(7)
                    datatype = rp(8)
                    companyname = rp(9)
                    If companyname = "p" Then companyname = "c:\pbsvb"
                    If Not PBS.isSQLConnection(companyname, "") Then
                        MyResult = getGIPricesDX(suppliercode2, minmarkup, accountname, useqtydisc, usereplacement, ignoreqtylimit, productname, datatype, companyname)
                    End If
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Extends the getgipricesdx layout with a numeric fix value and three error texts,
                ' so the company value moves to the thirteenth position. The same file-only rule
                ' applies.
                Case "getcalculatedpricesdx" 'v1.12
                    Dim suppliercode2 As String = rp(1) 'param1 = suppliercode
                    Dim minmarkup As Double = PBS.fnVal(rp(2))
                    Dim accountname As String = rp(3)
                    Dim useqtydisc As Boolean = PBS.fnTrue(rp(4))
                    Dim usereplacement As Boolean = PBS.fnTrue(rp(5))
                    Dim ignoreqtylimit As Boolean = PBS.fnTrue(rp(6))
                    Dim fix2 As Double = PBS.fnVal(rp(7))

                    Dim buyerror As String = rp(8)
                    Dim sellerror As String = rp(9)
                    Dim srperror As String = rp(10)
                    productname = rp(11)
                    datatype = rp(12)
                    companyname = rp(13)
                    If companyname = "p" Then companyname = "c:\pbsvb"
                    If Not PBS.isSQLConnection(companyname, "") Then
                        MyResult = getCalculatedPricesDX(suppliercode2, minmarkup, accountname, useqtydisc, usereplacement, ignoreqtylimit, fix2, buyerror, sellerror, srperror,
                                                            productname, datatype, companyname)
                    End If
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Five header values come first, followed by the same supplier, company, period,
                ' category, period-end and fix values as the other catalogue Cases.
                Case "getcatproductpricedx" 'v1.27 load info tables
                    Dim repthd As String = rp(1)
                    Dim imgthd As String = rp(2)
                    Dim logiasearchthd As String = rp(3)
                    Dim costthd As String = rp(4)
                    Dim stocktd As String = rp(5)
                    suppliercode = rp(6)
                    companyname = rp(7)
                    nextperiod = Val(rp(8))
                    catcode = rp(9)
                    If PBS.fnTrue(rp(10)) Then periodend = True Else periodend = False
                    fix = Val(rp(11))
                    If companyname = "p" Then companyname = "c:\pbsvb"
                    MyResult = GetCatProductPriceDX(repthd, imgthd, logiasearchthd, costthd, stocktd, suppliercode, companyname, nextperiod, catcode, periodend, fix)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The "p" default is applied to the fourth argument, datatype, not to the company
                ' value.
                Case "getproductstatus"
                    targetfield = rp(1)
                    companyname = rp(2)
                    afield2 = rp(3)
                    datatype = rp(4)
                    If PBS.fnTrue(rp(5)) Then periodend = True Else periodend = False
                    If datatype = "p" Then datatype = "c:\pbsvb"
                    MyResult = GetProductStatus(targetfield, companyname, afield2, datatype, periodend)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Same layout as getproductstatus, calling GetProductRefStatus.
                Case "getproductrefstatus"
                    targetfield = rp(1)
                    companyname = rp(2)
                    afield2 = rp(3)
                    datatype = rp(4)
                    If PBS.fnTrue(rp(5)) Then periodend = True Else periodend = False
                    If datatype = "p" Then datatype = "c:\pbsvb"
                    MyResult = GetProductRefStatus(targetfield, companyname, afield2, datatype, periodend)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Four trailing arguments are optional: the price multiplier, prefix, info-fields
                ' flag and opening-stock value, each with an empty or False default.
                Case "getproductdetailsdx"
                    targetfield = rp(1)
                    companyname = rp(2)
                    afield2 = rp(3)
                    productname = rp(4)
                    datatype = rp(5)
                    If PBS.fnTrue(rp(6)) Then periodend = True Else periodend = False
                    If datatype = "p" Then datatype = "c:\pbsvb"
                    Dim pricemultiplier As String = ""
                    If parameterCount > 7 Then pricemultiplier = rp(7)
                    Dim pfx As String = ""
                    If parameterCount > 8 Then pfx = rp(8)
                    Dim outinfofields As Boolean = False
                    If parameterCount > 9 Then outinfofields = PBS.fnTrue(rp(9))
                    Dim openingstockonly As String = ""
                    If parameterCount > 10 Then openingstockonly = rp(10)
                    MyResult = GetProductDetailsSQLDX(targetfield, companyname, afield2, productname, datatype, periodend, pricemultiplier, pfx, openingstockonly)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Only a folder value is read, with the "p" default applied.
                Case "getcataloglistdx"
                    datatype = rp(1)
                    If datatype = "p" Then datatype = "c:\pbsvb"
                    MyResult = GetCatalogListDX(datatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Same single-argument layout as getcataloglistdx, calling GetPDFListDX.
                Case "getpdflistdx"
                    datatype = rp(1)
                    If datatype = "p" Then datatype = "c:\pbsvb"
                    MyResult = GetPDFListDX(datatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' singlesubfolder defaults to True and onlyextractedfolders to False, and each is
                ' replaced only when its position is present.
                Case "getfilelistdx"
                    datatype = rp(1)
                    Dim subfolder As String = rp(2)
                    If datatype = "p" Then datatype = "c:\pbsvb"
                    Dim singlesubfolder As Boolean = True
                    Dim onlyextractedfolders As Boolean = False
                    If parameterCount > 3 Then singlesubfolder = PBS.fnTrue(rp(3))
                    If parameterCount > 4 Then onlyextractedfolders = PBS.fnTrue(rp(4))
                    MyResult = GetFileListDX(datatype, subfolder, singlesubfolder, onlyextractedfolders)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The folder value gets the "p" default, and the category code is passed as text
                ' to GetFileCount.
                Case "getfilecount"
                    datatype = rp(1)
                    Dim catcode2 As String = rp(2)
                    If datatype = "p" Then datatype = "c:\pbsvb"
                    Dim extractedonly As Boolean = True
                    MyResult = GetFileCount(datatype, catcode2)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The request names in this group and the methods they call differ: each oscar
                ' label calls the matching getRenneza method. Here six text arguments are passed
                ' and the last argument of getRennezaVehiclesDX is always "".
                Case "getoscarvehiclesdx"
                    Dim oscarcode As String = rp(1)
                    Dim producttype As String = rp(2)
                    Dim model As String = rp(3)
                    Dim body As String = rp(4)
                    Dim year As String = rp(5)
                    Dim subrange As String = rp(6)
                    MyResult = getRennezaVehiclesDX(oscarcode, producttype, model, body, year, subrange, "")
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Only a code is read.
                Case "getoscargroupsdx"
                    Dim code As String = rp(1)
                    MyResult = getRennezaGroupsDX(code)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Only a code is read.
                Case "getoscarpicdimdx"
                    Dim code As String = rp(1)
                    MyResult = getRennezaPicDimDX(code)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' A code and a condition are passed as text; unlike getxdx, the condition gets no
                ' character replacement.
                Case "getoscargroupsubcatdx"
                    Dim code As String = rp(1)
                    Dim condition As String = rp(2)
                    MyResult = getRennezaGroupSubCatDX(code, condition)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Only a code is read.
                Case "getoscarvindx"
                    Dim oscarcode As String = rp(1)
                    MyResult = getRennezaVINDX(oscarcode)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The state and number are passed as text with the code.
                Case "getoscarregodx"
                    Dim oscarcode As String = rp(1)
                    Dim regostate As String = rp(2)
                    Dim regonumber As String = rp(3)
                    MyResult = getRennezaRegoDX(oscarcode, regostate, regonumber)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Eight arguments are required, excludedcodes and catcode are optional and default
                ' to "". The last five arguments of getRennezaVehiclePartsDX are fixed values from
                ' this entry point.
                Case "getoscarvehiclepartsdx"
                    Dim makegroup As String = rp(1)
                    Dim modelgroup As String = rp(2)
                    Dim pagecode As String = rp(3)
                    companyname = rp(4)
                    period = rp(5)
                    If PBS.fnTrue(rp(6)) Then periodend = True Else periodend = False
                    Dim searchstring As String = rp(7)
                    Dim areacode As String = rp(8)
                    Dim excludedcodes As String
                    If parameterCount > 9 Then
                        excludedcodes = rp(9)
                    Else
                        excludedcodes = ""
                    End If
                    catcode = ""
                    If parameterCount > 10 Then catcode = rp(10)
                    MyResult = getRennezaVehiclePartsDX(makegroup, modelgroup, pagecode, companyname, period, periodend, searchstring, areacode, excludedcodes, catcode, False, "", 0, False, False)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The "p" default is applied to the fifth argument, and the last two arguments of
                ' GetProductPADX are always False and 0 from here.
                Case "getproductpadx" 'v V2.2.0.7
                    targetfield = rp(1)
                    companyname = rp(2)
                    afield2 = rp(3)
                    productname = rp(4)
                    datatype = rp(5)
                    If PBS.fnTrue(rp(6)) Then periodend = True Else periodend = False
                    If datatype = "p" Then datatype = "c:\pbsvb"
                    MyResult = GetProductPADX(targetfield, companyname, afield2, productname, datatype, periodend, False, 0)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The "p" default is applied to the company value, and the last two arguments of
                ' GetRefProductPADX are always "" and 0.
                Case "getrefproductpadx" 'v V2.2.0.7
                    tablename = rp(1)
                    companyname = rp(2)
                    dbtype = rp(3)
                    If companyname = "p" Then companyname = "c:\pbsvb"
                    MyResult = GetRefProductPADX(tablename, companyname, dbtype, "", 0)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The overwrite flag is required and the archive-delete flag is optional with a
                ' False default.
                Case "copyfile"
                    companyname = rp(1)
                    Dim sourcepath As String = rp(2)
                    Dim destpath As String = rp(3)
                    Dim overwrite As Boolean = PBS.fnTrue(rp(4))
                    Dim delarch As Boolean = False
                    If parameterCount > 5 Then delarch = PBS.fnTrue(rp(5))
                    MyResult = copyFile(companyname, sourcepath, destpath, overwrite, delarch)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Same flags as copyfile, but the first argument is a source path rather than a
                ' company value.
                Case "copyfiles"
                    Dim sourcepath As String = rp(1)
                    Dim destpath As String = rp(2)
                    Dim filename As String = rp(3)
                    Dim overwrite As Boolean = PBS.fnTrue(rp(4))
                    Dim delarch As Boolean = False
                    If parameterCount > 5 Then delarch = PBS.fnTrue(rp(5))
                    MyResult = copyFiles(sourcepath, destpath, filename, overwrite, delarch)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' All settings travel in one options string, so parsing it is up to
                ' copyFileswithFallback.
                Case "copyfileswithfallback" 'v3.1.6.1
                    Dim options As String = rp(1)
                    MyResult = copyFileswithFallback(options)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The Boolean result is stored into a String, so the caller receives "True" or
                ' "False".
                Case "detectv9process"  'v3.0.9.4
                    Dim result As Boolean = detectV9Process()
                    MyResult = result
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' As with detectv9process, the Boolean becomes the text "True" or "False".
                Case "closev9process"  'v3.0.9.2
                    Dim result As Boolean = closeV9Process()
                    MyResult = result
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The two passwords are passed as text, and the Boolean result reaches the caller
                ' as "True" or "False".
                Case "setpbspasswords" 'v3.1.1.6
                    companyname = rp(1)
                    Dim pboPass As String = rp(2)
                    Dim pbsPass As String = rp(3)
                    Dim result As Boolean = setPBSPasswords(companyname, pboPass, pbsPass)
                    MyResult = result
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The search option comes before the company value here.
                Case "generateordersavailable"
                    Dim searchoption As String = rp(1)
                    companyname = rp(2)
                    MyResult = GenerateOrdersAvailable(searchoption, companyname)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Six arguments are required; the last goes through PBS.fnTrue to become the
                ' cash-order flag.
                Case "generatecofrombo"
                    Dim pocode2 As String = rp(1)
                    companyname = rp(2)
                    Dim SOPOcode As String = rp(3)
                    Dim rec_code As String = rp(4)
                    Dim rec_qty As String = rp(5)
                    Dim isCashOrder As Boolean = PBS.fnTrue(rp(6))
                    MyResult = GenerateCOFromBO(pocode2, companyname, SOPOcode, rec_code, rec_qty, isCashOrder)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The statistics Cases from here on share one layout: company, reconcile flag,
                ' data type, request name, request key through PBS.fnVal, and an optional old data
                ' type defaulting to "". Each creates a new GenerateStatistics for the single
                ' call, so nothing is kept on that object between requests.
                Case "generatecustomerbalances" 'v V1.4.2 (<= v1.3.8)
                    companyname = rp(1)
                    Dim reconcile2 As Boolean = PBS.fnTrue(rp(2))
                    Dim mydatatype As String = rp(3)
                    requestname = rp(4)
                    requestkey = PBS.fnVal(rp(5))
                    Dim olddatatype As String = ""
                    If parameterCount > 6 Then olddatatype = rp(6)
                    Dim Obj As GenerateStatistics
                    Obj = New GenerateStatistics
                    MyResult = Obj.GenerateCustomerBalancesSQL(companyname, reconcile2, mydatatype, requestname, requestkey, olddatatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function

                ' Beyond the common statistics layout, two optional flags are read in the seventh
                ' and eighth positions; the call to GenerateCustomerStatisticsSQL receives only
                ' the six common values.
                Case "generatecustomerstatistics" 'v V1.4.2 (<= v1.3.8)
                    companyname = rp(1)
                    Dim reconcile2 As Boolean = PBS.fnTrue(rp(2))
                    Dim mydatatype As String = rp(3)
                    requestname = rp(4)
                    requestkey = PBS.fnVal(rp(5))
                    Dim olddatatype As String = ""
                    If parameterCount > 6 Then olddatatype = rp(6)
                    Dim refreshtable As Boolean = False
                    If parameterCount > 7 Then refreshtable = PBS.fnTrue(rp(7))
                    Dim attached As Boolean = False
                    If parameterCount > 8 Then attached = PBS.fnTrue(rp(8))
                    Dim Obj As GenerateStatistics
                    Obj = New GenerateStatistics
                    MyResult = Obj.GenerateCustomerStatisticsSQL(companyname, reconcile2, mydatatype, requestname, requestkey, olddatatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Uses the common statistics layout with GenerateSupplierBalancesSQL.
                Case "generatesupplierbalances"
                    companyname = rp(1)
                    Dim reconcile2 As Boolean = PBS.fnTrue(rp(2))
                    Dim mydatatype As String = rp(3)
                    requestname = rp(4)
                    requestkey = PBS.fnVal(rp(5))
                    Dim olddatatype As String = ""
                    If parameterCount > 6 Then olddatatype = rp(6)
                    Dim Obj As GenerateStatistics
                    Obj = New GenerateStatistics
                    MyResult = Obj.GenerateSupplierBalancesSQL(companyname, reconcile2, mydatatype, requestname, requestkey, olddatatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Uses the common layout plus one optional flag, calling
                ' GenerateSupplierStatisticsSQL with the six common values.
                Case "generatesupplierstatistics"
                    companyname = rp(1)
                    Dim reconcile2 As Boolean = PBS.fnTrue(rp(2))
                    Dim mydatatype As String = rp(3)
                    requestname = rp(4)
                    requestkey = PBS.fnVal(rp(5))
                    Dim olddatatype As String = ""
                    If parameterCount > 6 Then olddatatype = rp(6)
                    Dim refreshtable As Boolean = False
                    If parameterCount > 7 Then refreshtable = PBS.fnTrue(rp(7))
                    Dim Obj As GenerateStatistics
                    Obj = New GenerateStatistics
                    MyResult = Obj.GenerateSupplierStatisticsSQL(companyname, reconcile2, mydatatype, requestname, requestkey, olddatatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function

                ' Same pattern as generatecustomerstatistics, with two optional flags, calling
                ' GenerateProductStatisticsSQL.
                Case "generateproductstatistics" 'v V1.4.2 (<= v1.3.8)
                    companyname = rp(1)
                    Dim reconcile2 As Boolean = PBS.fnTrue(rp(2))
                    Dim mydatatype As String = rp(3)
                    requestname = rp(4)
                    requestkey = PBS.fnVal(rp(5))
                    Dim olddatatype As String = ""
                    If parameterCount > 6 Then olddatatype = rp(6)
                    Dim refreshtable As Boolean = False
                    If parameterCount > 7 Then refreshtable = PBS.fnTrue(rp(7))
                    Dim attached As Boolean = False
                    If parameterCount > 8 Then attached = PBS.fnTrue(rp(8))

                    Dim Obj As GenerateStatistics
                    Obj = New GenerateStatistics
                    MyResult = Obj.GenerateProductStatisticsSQL(companyname, reconcile2, mydatatype, requestname, requestkey, olddatatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Uses the common statistics layout with GenerateProdStat24SQL.
                Case "generateprodstat24"
                    companyname = rp(1)
                    Dim reconcile2 As Boolean = PBS.fnTrue(rp(2))
                    Dim mydatatype As String = rp(3)
                    requestname = rp(4)
                    requestkey = PBS.fnVal(rp(5))
                    Dim olddatatype As String = ""
                    If parameterCount > 6 Then olddatatype = rp(6)
                    Dim Obj As GenerateStatistics
                    Obj = New GenerateStatistics
                    MyResult = Obj.GenerateProdStat24SQL(companyname, reconcile2, mydatatype, requestname, requestkey, olddatatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Uses the common statistics layout with GenerateCsgnStat24SQL.
                Case "generatecsgnstat24"
                    companyname = rp(1)
                    Dim reconcile2 As Boolean = PBS.fnTrue(rp(2))
                    Dim mydatatype As String = rp(3)
                    requestname = rp(4)
                    requestkey = PBS.fnVal(rp(5))
                    Dim olddatatype As String = ""
                    If parameterCount > 6 Then olddatatype = rp(6)
                    Dim Obj As GenerateStatistics
                    Obj = New GenerateStatistics
                    MyResult = Obj.GenerateCsgnStat24SQL(companyname, reconcile2, mydatatype, requestname, requestkey, olddatatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function

                ' Uses the common statistics layout with GenerateCustomerEOMSQL.
                Case "generatecustomereom"
                    companyname = rp(1)
                    Dim reconcile2 As Boolean = PBS.fnTrue(rp(2))
                    Dim mydatatype As String = rp(3)
                    requestname = rp(4)
                    requestkey = PBS.fnVal(rp(5))
                    Dim olddatatype As String = ""
                    If parameterCount > 6 Then olddatatype = rp(6)
                    Dim Obj As GenerateStatistics
                    Obj = New GenerateStatistics
                    MyResult = Obj.GenerateCustomerEOMSQL(companyname, reconcile2, mydatatype, requestname, requestkey, olddatatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function

                ' This name and generatesuppliereomsql run the same code and call the same method,
                ' so either may be sent.
                Case "generatesuppliereom" 'v V1.4.2 (<= v1.3.8)
                    companyname = rp(1)
                    Dim reconcile2 As Boolean = PBS.fnTrue(rp(2))
                    Dim mydatatype As String = rp(3)
                    requestname = rp(4)
                    requestkey = PBS.fnVal(rp(5))
                    Dim olddatatype As String = ""
                    If parameterCount > 6 Then olddatatype = rp(6)
                    Dim Obj As GenerateStatistics
                    Obj = New GenerateStatistics
                    MyResult = Obj.GenerateSupplierEOMSQL(companyname, reconcile2, mydatatype, requestname, requestkey, olddatatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                Case "generatesuppliereomsql" 'v V1.4.2 (<= v1.3.8)
                    companyname = rp(1)
                    Dim reconcile2 As Boolean = PBS.fnTrue(rp(2))
                    Dim mydatatype As String = rp(3)
                    requestname = rp(4)
                    requestkey = PBS.fnVal(rp(5))
                    Dim olddatatype As String = ""
                    If parameterCount > 6 Then olddatatype = rp(6)
                    Dim Obj As GenerateStatistics
                    Obj = New GenerateStatistics
                    MyResult = Obj.GenerateSupplierEOMSQL(companyname, reconcile2, mydatatype, requestname, requestkey, olddatatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function

                ' This name and generateproducteomsql both call GenerateProductEOMSQL with
                ' identical arguments.
                Case "generateproducteom" 'v V1.4.2 (<= v1.3.8)
                    companyname = rp(1)
                    Dim reconcile2 As Boolean = PBS.fnTrue(rp(2))
                    Dim mydatatype As String = rp(3)
                    requestname = rp(4)
                    requestkey = PBS.fnVal(rp(5))
                    Dim olddatatype As String = ""
                    If parameterCount > 6 Then olddatatype = rp(6)
                    Dim Obj As GenerateStatistics
                    Obj = New GenerateStatistics
                    MyResult = Obj.GenerateProductEOMSQL(companyname, reconcile2, mydatatype, requestname, requestkey, olddatatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                Case "generateproducteomsql" 'v V1.4.2 (<= v1.3.8)
                    companyname = rp(1)
                    Dim reconcile2 As Boolean = PBS.fnTrue(rp(2))
                    Dim mydatatype As String = rp(3)
                    requestname = rp(4)
                    requestkey = PBS.fnVal(rp(5))
                    Dim olddatatype As String = ""
                    If parameterCount > 6 Then olddatatype = rp(6)
                    Dim Obj As GenerateStatistics
                    Obj = New GenerateStatistics
                    MyResult = Obj.GenerateProductEOMSQL(companyname, reconcile2, mydatatype, requestname, requestkey, olddatatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function

                ' This name and generateprodcsgneomsql both call GenerateProdCsgnEOMSQL with
                ' identical arguments.
                Case "generateprodcsgneom" 'v V1.4.2 (<= v1.3.8)
                    companyname = rp(1)
                    Dim reconcile2 As Boolean = PBS.fnTrue(rp(2))
                    Dim mydatatype As String = rp(3)
                    requestname = rp(4)
                    requestkey = PBS.fnVal(rp(5))
                    Dim olddatatype As String = ""
                    If parameterCount > 6 Then olddatatype = rp(6)
                    Dim Obj As GenerateStatistics
                    Obj = New GenerateStatistics
                    MyResult = Obj.GenerateProdCsgnEOMSQL(companyname, reconcile2, mydatatype, requestname, requestkey, olddatatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                Case "generateprodcsgneomsql" 'v V1.4.2 (<= v1.3.8)
                    companyname = rp(1)
                    Dim reconcile2 As Boolean = PBS.fnTrue(rp(2))
                    Dim mydatatype As String = rp(3)
                    requestname = rp(4)
                    requestkey = PBS.fnVal(rp(5))
                    Dim olddatatype As String = ""
                    If parameterCount > 6 Then olddatatype = rp(6)
                    Dim Obj As GenerateStatistics
                    Obj = New GenerateStatistics
                    MyResult = Obj.GenerateProdCsgnEOMSQL(companyname, reconcile2, mydatatype, requestname, requestkey, olddatatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Uses the common layout plus one optional flag, calling
                ' GenerateProductAreaStatisticsSQL with the six common values.
                Case "generateproductareastatistics" 'v V1.4.2 (<= v1.3.8)
                    companyname = rp(1)
                    Dim reconcile2 As Boolean = PBS.fnTrue(rp(2))
                    Dim mydatatype As String = rp(3)
                    requestname = rp(4)
                    requestkey = PBS.fnVal(rp(5))
                    Dim olddatatype As String = ""
                    If parameterCount > 6 Then olddatatype = rp(6)
                    Dim refreshtable As Boolean = False
                    If parameterCount > 7 Then refreshtable = PBS.fnTrue(rp(7))
                    Dim Obj As GenerateStatistics
                    Obj = New GenerateStatistics
                    MyResult = Obj.GenerateProductAreaStatisticsSQL(companyname, reconcile2, mydatatype, requestname, requestkey, olddatatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Uses the common statistics layout with GenerateProductAreaQtySQL.
                Case "generateproductareaqty" 'v V1.4.2 (<= v1.3.8)
                    companyname = rp(1)
                    Dim reconcile2 As Boolean = PBS.fnTrue(rp(2))
                    Dim mydatatype As String = rp(3)
                    requestname = rp(4)
                    requestkey = PBS.fnVal(rp(5))
                    Dim olddatatype As String = ""
                    If parameterCount > 6 Then olddatatype = rp(6)
                    Dim Obj As GenerateStatistics
                    Obj = New GenerateStatistics
                    MyResult = Obj.GenerateProductAreaQtySQL(companyname, reconcile2, mydatatype, requestname, requestkey, olddatatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function

                ' Uses the common statistics layout with GenerateProductOrdersSQL.
                Case "generateproductorders" 'v V1.4.2 (<= v1.3.8)
                    companyname = rp(1)
                    Dim reconcile2 As Boolean = PBS.fnTrue(rp(2))
                    Dim mydatatype As String = rp(3)
                    requestname = rp(4)
                    requestkey = PBS.fnVal(rp(5))
                    Dim olddatatype As String = ""
                    If parameterCount > 6 Then olddatatype = rp(6)
                    Dim Obj As GenerateStatistics
                    Obj = New GenerateStatistics
                    MyResult = Obj.GenerateProductOrdersSQL(companyname, reconcile2, mydatatype, requestname, requestkey, olddatatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Uses the common statistics layout with GenerateProductAreaOrdersSQL.
                Case "generateproductareaorders" 'v V1.4.2 (<= v1.3.8)
                    companyname = rp(1)
                    Dim reconcile2 As Boolean = PBS.fnTrue(rp(2))
                    Dim mydatatype As String = rp(3)
                    requestname = rp(4)
                    requestkey = PBS.fnVal(rp(5))
                    Dim olddatatype As String = ""
                    If parameterCount > 6 Then olddatatype = rp(6)
                    Dim Obj As GenerateStatistics
                    Obj = New GenerateStatistics
                    MyResult = Obj.GenerateProductAreaOrdersSQL(companyname, reconcile2, mydatatype, requestname, requestkey, olddatatype)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' Unlike the rest of the statistics group, only the company value is read and
                ' passed.
                Case "generatebranchtransfers" 'v V1.4.2 (<= v1.3.8)
                    companyname = rp(1)
                    Dim Obj As GenerateStatistics
                    Obj = New GenerateStatistics
                    MyResult = Obj.generateBranchTransfersSQL(companyname)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' This summary is produced by a method called directly, not through a
                ' GenerateStatistics object.
                Case "generateeomsummary" 'v V2.2.8.2
                    companyname = rp(1)
                    MyResult = generateEOMSummary(companyname)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function
                ' The test is written the other way round from most Cases: an SQL connection value
                ' runs setNewPeriodSQL and anything else runs setNewPeriod.
                Case "setnewperiod"
                    companyname = rp(1)
                    If PBS.isSQLConnection(companyname, "") Then
                        MyResult = setNewPeriodSQL(companyname)
                    Else
                        MyResult = setNewPeriod(companyname)
                    End If
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function

                ' The storage flag is required in the fourth position and the modifier is optional
                ' with an empty default.
                Case "initialisestocktake" 'v V1.5.3
                    companyname = rp(1)
                    Dim xyear As String = rp(2)
                    Dim description As String = rp(3)
                    Dim storeutilityfields As Boolean = PBS.fnTrue(rp(4))
                    Dim modifier As String = ""
                    If parameterCount > 5 Then modifier = rp(5)
                    MyResult = initialiseStocktake(companyname, xyear, description, storeutilityfields, modifier)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function

                ' The company value and request name are passed as text.
                Case "initialiseproductlocations" 'v V2.2.9.3
                    companyname = rp(1)
                    requestname = rp(2)
                    MyResult = initialiseProductLocations(companyname, requestname)
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function

                Case "getversion"
                    MyResult = POLVersion
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function

                ' A request whose name is empty gets a banner with the version and no "!" prefix,
                ' which lets a caller check that the service answers without invoking any
                ' operation.
                Case ""
                    MyResult = "PeachOnlineServer: " & POLVersion
                    threadResult = MyResult
                    getFunction = MyResult
                    Exit Function

                ' An unknown name produces a "!" message that includes the version and the
                ' lowercased name, so a request for "FooBar" reports "foobar".
                Case Else 'v2.1.2.4
                    threadResult = "!" & "PeachOnlineServer:( Version " & POLVersion & ") - Function not found: " & function_lcase
                    getFunction = threadResult
                    Exit Function
            End Select
        Catch ex As Exception
            ' The error is logged with the runtime type name and this method's name before the
            ' result string is built, so the log keeps the full message even when the returned
            ' text is shortened.
            PBS.LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            ' The guard keeps rp(0) from being read when the array is empty, since that read would
            ' throw again inside the handler.
            If parameterCount > 0 Then
                ' The original casing of the name is kept here, and the combined text is cut to
                ' 250 characters: a failing "GetDX" call returns "!GetDX:" followed by the
                ' message, and anything past the 250th character is dropped.
                threadResult = "!" & Mid(rp(0) & ":" & ex.Message, 1, 250)
            Else
                ' Reached when the array is empty, so the message alone is returned, again
                ' shortened to 250 characters.
                threadResult = "!" & Mid(ex.Message, 1, 250)
            End If
            getFunction = threadResult
            Exit Function
        End Try

    End Function

#End Region

End Class
