' Routes one request to a JalneRio method and returns that method's reply as a string. The request
' is a string array: its first entry names the operation and later entries are the arguments, read
' by position. The name is lower-cased and tested against each branch in turn. The first branch
' that matches reads and converts its arguments, calls one method, stores the reply in
' threadResult and returns it. A trailing numeric entry of eight or more characters is left out of
' the count av, which every "av >" test for optional arguments relies on. A reply that starts with
' ! marks failure: an unknown name, a caught exception, or an error reply that some branches retry
' once after Delay.
Partial Public Class JalneRio

    ''' <summary>
    ''' rp(0) must hold the request name, and each branch expects its arguments at fixed positions
    ''' from rp(1). Most branches need every position they read up to their last required one; only
    ''' the "av &gt;" and "rp.Length &gt;" tests make a position optional. The reply is both
    ''' returned and left in threadResult.
    ''' </summary>
    Friend Function getFunction(ByVal rp() As String) As String
        ' av starts as the full entry count and may drop by one just below. A test such as "If av
        ' > 4" then means that rp(4) exists and is not the trailing number.
        Dim av As Integer = 0
        'output expected that its probably been expanded
        av = rp.Length
        ' Only arrays with at least two entries are checked, so a lone request name is never taken
        ' as the trailing number. Example: {"refreshpbs","x","y","87654321"} has length 4. Its
        ' last entry has eight characters and is numeric, so av becomes 3 and the optional rp(3)
        ' of refreshpbs is not read.
        If av > 1 Then 'we want to test for something added to the end - most likely a checksum
            ' Both tests must pass. "1234567" has only seven characters, so av stays at the full
            ' length. A real last argument of eight or more digits is dropped from av in the same
            ' way as a trailing number.
            If rp(rp.Length - 1).Length >= 8 And IsNumeric(rp(rp.Length - 1)) Then
                av = rp.Length - 1
            End If
        End If
        ' Every step inside the Try is covered by the Catch below, including reading rp(0),
        ' reading a position the caller did not send, converting an argument and the called method
        ' itself. Each of these failures becomes a ! reply, so the exception never reaches the
        ' caller.
        Try
            ' Only the name is lower-cased, so "GetDX" and "getdx" reach the same branch. All
            ' argument text keeps its case.
            Dim f As String = LCase(rp(0)) 'this converts the first entry in the array to lcase
            Dim s As String = "" 'output
            ' getversion needs no arguments and is tested first, so a version query never runs any
            ' of the later comparisons.
            If f = "getversion" Then 'omits
                s = POLVersion
                ' Every branch writes its reply to threadResult as well as returning it, so the
                ' latest reply stays on the instance after the call.
                threadResult = s
                Return s
            End If
            ' appendbinarydata needs all eight positions rp(1) to rp(8). If one is missing, the
            ' index error is caught below and returned with a ! prefix, the request name and the
            ' message.
            If f = "appendbinarydata" Then
                Dim filn As String = rp(1)
                Dim ext As String = rp(2)
                Dim ss As String = rp(3)
                Dim t As String = rp(4)
                Dim f2 As String = rp(5)
                ' In this branch the two numbers go through fnVal and the flag goes through
                ' fnTrue. These are the helpers this dispatcher uses for most numeric and
                ' true/false arguments.
                Dim pd As Double = fnVal(rp(6))
                Dim dl As Double = fnVal(rp(7))
                Dim x As Boolean = fnTrue(rp(8))
                s = appendBinarydata(filn, ext, ss, t, f2, pd, dl, x)
                threadResult = s
                Return s
            End If
            ' appendpbspostdata takes four positions. The last one is numeric text.
            If f = "appendpbspostdata" Then
                Dim filn As String = rp(1)
                Dim t As String = rp(2)
                Dim po As String = rp(3)
                ' Val reads the leading number of rp(4) and gives a Double, and the String
                ' declaration turns it back into text. For example, "12abc" becomes 12 and is
                ' passed on as "12", and text with no leading digits is passed on as "0".
                Dim dl As String = Val(rp(4))
                s = appendPBSPostData(filn, t, po, dl)
                threadResult = s
                Return s
            End If
            ' zipcopyextract needs six positions, and the sixth is a flag read through fnTrue.
            If f = "zipcopyextract" Then
                Dim l As String = rp(1)
                Dim t As String = rp(2)
                Dim s1 As String = rp(3)
                Dim po As String = rp(4)
                Dim zfn As String = rp(5)
                Dim x As Boolean = fnTrue(rp(6))
                s = zipcopyextract(l, t, s1, po, zfn, x)
                threadResult = s
                Return s
            End If
            If f = "processpbspost" Then
                Dim pd As String = rp(1)
                ' c goes through the same Val-then-String step as dl above: "7 items" is passed to
                ' processPBSPost as "7".
                Dim c As String = Val(rp(2))
                s = processPBSPost(pd, c)
                threadResult = s
                Return s
            End If
            ' The branches from here to getservertoken each take one folder-style argument at
            ' rp(1), or none at all.
            If f = "recoverdatabases" Then
                Dim pd As String = rp(1)
                s = recoverDatabases(pd)
                threadResult = s
                Return s
            End If
            ' getservertoken and getserverdrives read no arguments, so any extra entries in rp are
            ' ignored.
            If f = "getservertoken" Then
                s = getToken()
                threadResult = s
                Return s
            End If
            If f = "getserverdrives" Then
                s = getServerDrives()
                threadResult = s
                Return s
            End If
            If f = "refreshpbsdate" Then
                Dim pd As String = rp(1)
                s = refreshPbsDate(pd)
                threadResult = s
                Return s
            End If
            If f = "setfinancialyearstartenddates" Then
                Dim pd As String = rp(1)
                s = setFinancialYearStartEndDates(pd)
                threadResult = s
                Return s
            End If
            ' getdbversion reads the folder from rp(1) and the database name from rp(2).
            If f = "getdbversion" Then
                Dim pd As String = rp(1)
                Dim dbn As String = rp(2)
                s = getDBversion(pd, dbn)
                threadResult = s
                Return s
            End If
            ' verifyuser reads folder, user, password and pn from rp(1) to rp(4). Its fifth
            ' parameter is always False on this route.
            If f = "verifyuser" Then
                Dim pd As String = rp(1)
                Dim usr As String = rp(2)
                Dim pwd As String = rp(3)
                Dim pn As String = rp(4)
                s = verifyUser(pd, usr, pwd, pn, False)
                threadResult = s
                Return s
            End If
            If f = "checklogfile" Then
                Dim log As String = rp(1)
                s = checkLogFile(log)
                threadResult = s
                Return s
            End If
            ' getv12user reads two flags from rp(3) and rp(4) through fnTrue. Its fifth parameter
            ' is fixed at False.
            If f = "getv12user" Then
                Dim Un As String = rp(1)
                Dim pwd As String = rp(2)
                Dim oo As Boolean = fnTrue(rp(3))
                Dim gc As Boolean = fnTrue(rp(4)) 'need the con string)
                s = Getv12User(Un, pwd, oo, gc, False)
                threadResult = s
                Return s
            End If
            ' verifyv12user and verifypoluser, below, read the same four positions: folder, user,
            ' password and token.
            If f = "verifyv12user" Then
                Dim pd As String = rp(1)
                Dim usr As String = rp(2)
                Dim pwd As String = rp(3)
                Dim tko As String = rp(4)
                s = verifyv12User(pd, usr, pwd, tko)
                threadResult = s
                Return s
            End If
            ' getpoluser takes the user name first, then the password, then rp(3), with no folder
            ' argument.
            If f = "getpoluser" Then
                Dim Un As String = rp(1)
                Dim pwd As String = rp(2)
                Dim cs As String = rp(3)
                s = GetPOLUser(Un, pwd, cs)
                threadResult = s
                Return s
            End If
            If f = "verifypoluser" Then
                Dim pd As String = rp(1)
                Dim usr As String = rp(2)
                Dim pwd As String = rp(3)
                Dim tko As String = rp(4)
                s = VerifyPOLUser(pd, usr, pwd, tko)
                threadResult = s
                Return s
            End If

            ' gethasharray takes the table name before the folder, the reverse of most branches
            ' here. The third value goes through Val, so an empty rp(3) gives 0.
            If f = "gethasharray" Then
                Dim tabl As String = rp(1)
                Dim pd As String = rp(2)
                Dim dbp As Double = Val(rp(3))
                s = getHashArray(tabl, pd, dbp)
                threadResult = s
                Return s
            End If
            ' encryptdatabase and decryptdatabase read the same two positions: folder and file
            ' name.
            If f = "encryptdatabase" Then
                Dim pd As String = rp(1)
                Dim fn As String = rp(2)
                s = encryptDatabase(pd, fn)
                threadResult = s
                Return s
            End If
            If f = "decryptdatabase" Then
                Dim pd As String = rp(1)
                Dim fn As String = rp(2)
                s = decryptDatabase(pd, fn)
                threadResult = s
                Return s
            End If
            ' logviewdx passes rp(1) to rp(4) straight through, with the folder last.
            If f = "logviewdx" Then
                Dim un As String = rp(1)
                Dim dv As String = rp(2)
                Dim vr As String = rp(3)
                Dim pd As String = rp(4)
                s = logviewdx(un, dv, vr, pd)
                threadResult = s
                Return s
            End If
            ' flagunpaidstktrans needs three positions: a prefix, a file name and cn.
            If f = "flagunpaidstktrans" Then
                Dim pre As String = rp(1)
                Dim fn As String = rp(2)
                Dim cn As String = rp(3)
                s = flagUnpaidStktrans(pre, fn, cn)
                threadResult = s
                Return s
            End If
            ' extractzipfile always sends an empty third argument from this route.
            If f = "extractzipfile" Then
                Dim pd As String = rp(1)
                Dim fn As String = rp(2)
                s = extractZipFile(pd, fn, "")
                threadResult = s
                Return s
            End If
            ' dis comes from Val and is narrowed to Integer by implicit conversion, which rounds
            ' to the nearest whole number with ties to even. So "2.6" gives 3 and "2.5" gives 2.
            If f = "lockdatabase" Then
                Dim pd As String = rp(1)
                Dim dbn As String = rp(2)
                Dim pwd As String = rp(3)
                Dim dis As Integer = Val(rp(4))
                s = lockDatabase(pd, dbn, pwd, dis)
                threadResult = s
                Return s
            End If
            If f = "unlockdatabase" Then
                Dim pd As String = rp(1)
                s = unlockDatabase(pd)
                threadResult = s
                Return s
            End If
            ' getlockstatus always gets an empty third argument from this route.
            If f = "getlockstatus" Then
                Dim pd As String = rp(1)
                Dim dbn As String = rp(2)
                s = getLockStatus(pd, dbn, "")
                threadResult = s
                Return s
            End If
            If f = "resetdatabases" Then
                Dim pd As String = rp(1)
                s = resetDatabases(pd)
                threadResult = s
                Return s
            End If
            ' checkpbs takes the prefix before the folder, and refreshpbs below does the same.
            If f = "checkpbs" Then
                Dim pre As String = rp(1)
                Dim pd As String = rp(2)
                s = CheckPBS(pre, pd)
                threadResult = s
                Return s
            End If

            ' iu is read only when av > 3, so {"refreshpbs","pre","pd"} calls RefreshPBS with iu =
            ' 0. A trailing eight-digit number at rp(3) also leaves iu at 0.
            If f = "refreshpbs" Then
                Dim pre As String = rp(1)
                Dim pd As String = rp(2)
                Dim iu As Integer = 0
                If av > 3 Then iu = fnVal(rp(3))
                s = RefreshPBS(pre, pd, iu)
                threadResult = s
                Return s
            End If

            ' refreshdb takes the database before the prefix, the reverse of checkpbs.
            If f = "refreshdb" Then
                Dim db As String = rp(1)
                Dim pre As String = rp(2)
                s = RefreshDB(db, pre)
                threadResult = s
                Return s
            End If
            ' All four positions are required. They pass straight through in the same order.
            If f = "flagduplicates" Then 'flagDuplicates(ByVal pre As String, ByVal tbl As String, ByVal ind As String, ByVal pd As String)
                Dim pre As String = rp(1)
                Dim tb As String = rp(2)
                Dim ind As String = rp(3)
                Dim pd As String = rp(4)
                s = flagDuplicates(pre, tb, ind, pd)
                threadResult = s
                Return s
            End If
            ' updatev12licence takes two positions. checkv12licence below adds rp(3) as a third.
            If f = "updatev12licence" Then
                Dim pd As String = rp(1)
                Dim cc As String = rp(2)
                s = updatev12Licence(pd, cc)
                threadResult = s
                Return s
            End If
            If f = "checkv12licence" Then
                Dim pd As String = rp(1)
                Dim cc As String = rp(2)
                Dim fp As String = rp(3)

                s = checkv12licence(pd, cc, fp)
                threadResult = s
                Return s
            End If
            ' yrv is the only converted argument here. It comes from rp(4) through fnTrue.
            If f = "updateuserlog" Then
                Dim pd As String = rp(1)
                Dim ty As String = rp(2)
                Dim unm As String = rp(3)
                Dim yrv As Boolean = fnTrue(rp(4))
                s = updateuserlog(pd, ty, unm, yrv)
                threadResult = s
                Return s
            End If
            ' dbver defaults to 32 when only the folder is sent. {"initialisedatabases","d","40"}
            ' gives av = 3 and dbver = 40. {"initialisedatabases","d","12345678"} gives av = 2,
            ' because the last entry counts as a trailing number, so dbver stays 32.
            If f = "initialisedatabases" Then
                Dim pd As String = rp(1)
                Dim dbver As Integer = 32
                If av > 2 Then dbver = Val(rp(2)) 'includes max number of username logins '3.1
                s = initialiseDatabases(pd, dbver)
                threadResult = s
                Return s
            End If
            ' hp is required at rp(2). dbver is optional at rp(3) and defaults to 32, as in the
            ' branch above.
            If f = "initialisehistorydatabases" Then
                Dim pd As String = rp(1)
                Dim hp As Integer = fnVal(rp(2))
                Dim dbver As Integer = 32
                If av > 3 Then dbver = Val(rp(3))
                s = initialiseHistoryDatabases(pd, hp, dbver)
                threadResult = s
                Return s
            End If
            ' CreateGLOB takes the folder and one more text value.
            If f = "createglob" Then
                Dim pd As String = rp(1)
                Dim grv As String = rp(2)
                s = CreateGLOB(pd, grv)
                threadResult = s
                Return s
            End If
            ' All four positions are required. The last one is a flag read through fnTrue.
            If f = "calcglbalance" Then 'pd, glr.CtlXField("dc"), per) leaves gb and updates the re - calculate balance
                Dim pd As String = rp(1)
                Dim dc As String = rp(2)
                Dim per As String = rp(3)
                Dim cpbf As Boolean = fnTrue(rp(4))
                s = calcGLBalance(pd, dc, per, cpbf)
                threadResult = s
                Return s
            End If
            If f = "updateglbalance" Then
                Dim pd As String = rp(1)
                Dim glr As String = rp(2)
                s = UpdateGLBalance(pd, glr)
                threadResult = s
                Return s
            End If
            ' GLRePostTrading takes the folder, l and a text cqtr. In glrebuild below, cqtr is a
            ' flag instead.
            If f = "glreposttrading" Then
                Dim pd As String = rp(1)
                Dim l As String = rp(2)
                Dim cqtr As String = rp(3)
                s = GLRePostTrading(pd, l, cqtr)
                threadResult = s
                Return s
            End If
            ' run, per and cqtr are optional and default to False, "" and False. They are read by
            ' position, so a caller must also send run and per to set cqtr.
            If f = "glrebuild" Then
                Dim pd As String = rp(1)
                Dim pre As String = rp(2)
                Dim run As Boolean = False
                If av > 3 Then run = fnTrue(rp(3))
                Dim per As String = ""
                If av > 4 Then per = rp(4)
                Dim cqtr As Boolean = False
                If av > 5 Then cqtr = fnTrue(rp(5))
                s = GLRebuild(pd, pre, run, per, cqtr)
                threadResult = s
                Return s
            End If
            ' rf and c are optional and default to "" and 0. c goes through fnVal.
            If f = "updateglpost" Then
                Dim ss As New Stopwatch
                ss.Start()
                Dim pd As String = rp(1)
                Dim rf As String = ""
                If av > 2 Then rf = rp(2)
                Dim c As Integer = 0
                If av > 3 Then c = fnVal(rp(3))
                s = UpdateGLPost(pd, rf, c)
                threadResult = s
                ss.Stop()
                Return s
            End If
            ' gettablenames reads the folder and the database name.
            If f = "gettablenames" Then
                Dim pd As String = rp(1)
                Dim db As String = rp(2)
                s = getTableNames(pd, db)
                threadResult = s
                Return s
            End If
            ' Optimise's analysis file (009): the rows of a table whose search field holds a value, a database's tables
            ' (a row each) and the rows of a query.
            If f = "gettables" Then
                ' Opens the file named by folder rp(1) and file rp(2), joined by a backslash. DAO
                ' opens it shared and read-only, with the class's stored database password. rp(3)
                ' and rp(4) are placed into the SQL text as the table and field names. rp(5) is
                ' bound to the pv Text(255) parameter, so its value is compared as text and is not
                ' part of the SQL.
                Dim xdb As Microsoft.Office.Interop.Access.Dao.Database = DBEngine.OpenDatabase(rp(1) & "\" & rp(2), False, True, ";pwd=" & dbPwd)
                Dim qd As Microsoft.Office.Interop.Access.Dao.QueryDef = xdb.CreateQueryDef("", "PARAMETERS pv Text ( 255 ); select * from " & rp(3) & " where " & rp(4) & " = pv")
                qd.Parameters("pv").Value = rp(5)
                ' The rows whose field equals rp(5) are turned into the reply by
                ' CreateDXFromRecordset. The database is closed only after the reply text has been
                ' built from the open recordset.
                s = CreateDXFromRecordset(qd.OpenRecordset(), 0, "")
                xdb.Close()
                threadResult = s
                Return s
            End If
            If f = "getfieldslist" Then
                ' getfieldslist reads rp(2) and rp(3), and rp(1) is not used.
                s = getTableNames(rp(2), rp(3))
                ' A reply that starts with ! is passed back unchanged. Otherwise each comma
                ' becomes a ~|0~_ separator, and a leading Table entry is added. For example,
                ' "A,B" becomes "0~_Table~|0~_A~|0~_B".
                If Mid(s, 1, 1) <> "!" Then s = "0~_Table~|0~_" & s.Replace(",", "~|0~_")
                threadResult = s
                Return s
            End If
            If f = "dsgetdata" Then
                ' dsgetdata also skips rp(1) and passes rp(2) to rp(4) to GetCDX. Unlike the
                ' getcdx branch, it expands no shorthand file codes.
                s = GetCDX(rp(2), rp(3), rp(4))
                threadResult = s
                Return s
            End If
            ' getindexnames takes the folder, the database and the table, in that order.
            If f = "getindexnames" Then
                Dim pd As String = rp(1)
                Dim db As String = rp(2)
                Dim t As String = rp(3)
                s = getIndexNames(pd, db, t)
                threadResult = s
                Return s
            End If
            ' updateinfofield needs four positions: folder, u, value and field.
            If f = "updateinfofield" Then
                Dim pd As String = rp(1)
                Dim u As String = rp(2)
                Dim vl As String = rp(3)
                Dim fd As String = rp(4)
                s = updateInfoField(pd, u, vl, fd)
                threadResult = s
                Return s
            End If
            ' addtablefields takes the database first and the folder third.
            If f = "addtablefields" Then
                Dim db As String = rp(1)
                Dim t As String = rp(2)
                Dim pd As String = rp(3)
                Dim r As String = rp(4)
                s = AddTableFields(db, t, pd, r)
                threadResult = s
                Return s
            End If
            If f = "createtableuids" Then
                Dim pd As String = rp(1)
                Dim db As String = rp(2)
                s = CreateTableUIDs(pd, db)
                threadResult = s
                Return s
            End If
            ' dbp is narrowed from Val to Integer. strw and x are optional and default to "" and
            ' False. x can only be sent together with strw.
            If f = "getuidarray" Then
                Dim db As String = rp(1)
                Dim t As String = rp(2)
                Dim dbp As Integer = Val(rp(3))
                Dim strw As String = ""
                If av > 4 Then strw = rp(4)
                Dim x As Boolean = False
                If av > 5 Then x = fnTrue(rp(5))
                s = getuidarray(db, t, dbp, strw, x)
                threadResult = s
                Return s
            End If
            ' n goes through Val, so an empty or non-numeric rp(3) gives 0.
            If f = "getdatelist" Then
                Dim db As String = rp(1)
                Dim pd As String = rp(2)
                Dim n As Integer = Val(rp(3))
                s = getdatelist(db, pd, n)
                threadResult = s
                Return s
            End If
            If f = "createpbsindexes" Then
                Dim db As String = rp(1)
                Dim pd As String = rp(2)
                s = CreatePBSIndexes(db, pd)
                threadResult = s
                Return s
            End If
            ' This test uses rp.Length, not av, so any fifth entry is read as the flag, including
            ' one that av leaves out as a trailing number.
            If f = "createpbstableindexes" Then
                Dim db As String = rp(1)
                Dim t As String = rp(2)
                Dim pd As String = rp(3)
                Dim reb As Boolean = False
                If rp.Length > 4 Then reb = fnTrue(rp(4))

                s = CreatePBSTableIndexes(db, t, pd, reb)
                threadResult = s
                Return s
            End If
            ' mk is read whenever a sixth entry exists, by the same rp.Length rule as the branch
            ' above.
            If f = "createpbstableindex" Then
                Dim pd As String = rp(1)
                Dim db As String = rp(2)
                Dim t As String = rp(3)
                Dim ind As String = rp(4)
                Dim mk As Boolean = False
                If rp.Length > 5 Then mk = fnTrue(rp(5))
                s = CreatePBSTableIndex(pd, db, t, ind, mk)
                threadResult = s
                Return s
            End If
            If f = "createpbstables" Then
                Dim db As String = rp(1)
                Dim pd As String = rp(2)
                s = CreatePBSTables(db, pd)
                threadResult = s
                Return s
            End If
            If f = "repairdatabase" Then
                Dim pd As String = rp(1)
                Dim db As String = rp(2)
                s = RepairDatabase(pd, db)
                threadResult = s
                Return s
            End If
            ' db is optional and defaults to an empty string.
            If f = "compactreferencedatabase" Then 'compactReferenceDatabase(ByVal pd As String, Optional ByVal db As String = "")
                Dim pd As String = rp(1)
                Dim db As String = ""
                If av > 2 Then db = rp(2)
                s = CompactReferenceDatabase(pd, db)
                threadResult = s
                Return s
            End If
            ' The sheet name is optional and defaults to an empty string.
            If f = "readexcelfiledx" Then
                Dim fln As String = rp(1)
                Dim sh As String = "" 'optional
                If av > 2 Then sh = rp(2)
                s = readExcelFileDX(fln, sh)
                threadResult = s
                Return s
            End If
            ' The request sends the file name before the data, but saveExcelFileDX takes the data
            ' first. The two are swapped in the call below.
            If f = "saveexcelfiledx" Then
                Dim fln As String = rp(1)
                Dim str As String = rp(2)
                Dim sh As String = ""
                If av > 3 Then sh = rp(3)
                s = saveExcelFileDX(str, fln, sh)
                threadResult = s
                Return s
            End If
            If f = "getfilesize" Then
                Dim pd As String = rp(1)
                Dim fn As String = rp(2)
                s = getFileSize(pd, fn)
                threadResult = s
                Return s
            End If
            If f = "getfiledata" Then
                Dim fn As String = rp(1)
                Dim pre As String = rp(2)
                s = getFileData(fn, pre)
                threadResult = s
                Return s
            End If
            ' Both sp and dl must be sent from this route. Val makes any non-numeric text 0, and
            ' dl is then narrowed to Integer.
            If f = "getpbspostdata" Then '(ByVal fn As String, ByVal pre As String, _
                '            Optional ByVal sp As Double = 0, Optional ByVal dl As Integer = POLsegment) As String
                Dim fn As String = rp(1)
                Dim pre As String = rp(2)
                Dim sp As Double = Val(rp(3))
                Dim dl As Integer = Val(rp(4))
                s = getPbsPostData(fn, pre, sp, dl)
                threadResult = s
                Return s
            End If
            ' x is read through fnTrue whenever a fifth entry exists, by the rp.Length rule.
            If f = "updatefiledata" Then
                Dim fn As String = rp(1)
                Dim pre As String = rp(2)
                Dim d As String = rp(3)
                Dim x As Boolean = False
                If rp.Length > 4 Then x = fnTrue(rp(4))
                s = updateFileData(fn, pre, d, x)
                threadResult = s
                Return s
            End If
            ' All four positions from rp(1) are required. The flag at rp(5) follows the rp.Length
            ' rule.
            If f = "updatefiledatadelimited" Then 'updateFileDataDelimited(ByVal fn As String, ByVal pre As String, d As String, ByVal lgf As String, Optional ByVal x As Boolean = False) As String
                Dim fn As String = rp(1)
                Dim pre As String = rp(2)
                Dim d As String = rp(3)
                Dim lgf As String = rp(4)
                Dim x As Boolean = False
                If rp.Length > 5 Then x = fnTrue(rp(5))
                s = updateFileDataDelimited(fn, pre, d, lgf, x)
                threadResult = s
                Return s
            End If
            ' copyremotefile passes the source name, the target name and rp(3) straight through.
            If f = "copyremotefile" Then
                Dim fn As String = rp(1)
                Dim fnto As String = rp(2)
                Dim url As String = rp(3)
                s = CopyRemoteFile(fn, fnto, url)
                threadResult = s
                Return s
            End If
            If f = "getfileversion" Then
                Dim fn As String = rp(1)
                s = GetFileVersion()
                threadResult = s
                Return s
            End If
            ' getinfofields reads the prefix and the database. updateinfofields below adds rp(3)
            ' and always passes False as its fourth parameter.
            If f = "getinfofields" Then
                Dim pre As String = rp(1)
                Dim db As String = rp(2)
                s = getInfoFields(pre, db)
                threadResult = s
                Return s
            End If
            If f = "updateinfofields" Then
                Dim pre As String = rp(1)
                Dim db As String = rp(2)
                Dim sdb As String = rp(3)
                s = updateInfoFields(pre, db, sdb, False)
                threadResult = s
                Return s
            End If
            ' ret is optional and defaults to False. The four positions before it are required.
            If f = "getaddcontactsarraydx" Then
                Dim dt As String = rp(1)
                Dim ds As String = rp(2)
                Dim pd As String = rp(3)
                Dim rew As String = rp(4)
                Dim ret As Boolean = False
                If av > 5 Then ret = fnTrue(rp(5))
                s = getAddContactsArrayDX(dt, ds, pd, rew, ret)
                threadResult = s
                Return s
            End If
            ' adj and oth are required flags. spf, oep and gov are optional and default to False,
            ' and they must be sent in that order. The ninth parameter of GetCustomerPricingDX is
            ' always False from here.
            If f = "getcustomerpricingdx" Then
                Dim c As String = rp(1)
                Dim pd As String = rp(2)
                Dim pc As String = rp(3)
                Dim adj, oth As Boolean
                adj = fnTrue(rp(4))
                oth = fnTrue(rp(5))
                Dim spf As Boolean = False
                If av > 6 Then spf = fnTrue(rp(6))
                Dim oep As Boolean = False
                If av > 7 Then oep = fnTrue(rp(7))
                Dim gov As Boolean = False
                If av > 8 Then gov = fnTrue(rp(8))
                s = GetCustomerPricingDX(c, pd, pc, adj, oth, spf, oep, gov, False)
                threadResult = s
                Return s
            End If
            If f = "getcustomerrefpricingdx" Then 'GetCustomerRefPricingDX(ByVal c As String, ByVal pd As String, ByVal pc As String) As String
                Dim c As String = rp(1)
                Dim pd As String = rp(2)
                Dim pc As String = rp(3)
                s = GetCustomerRefPricingDX(c, pd, pc)
                threadResult = s
                Return s
            End If
            ' All twelve positions are required.
            If f = "setpricefrommatrix" Then 'SetPricefromMatrix(ByVal pd As String, ByVal cn As Integer, ByVal fm1 As String, ByVal fm2 As String, _
            '               ByVal fpc As String, ByVal fm As String, ByVal fsp As String, _
            '                ByVal tm1 As String, ByVal tm2 As String, ByVal tpc As String, ByVal tmsg As String, ByVal po As String) As String
                Dim pd As String = rp(1)
                ' cn is converted from text to Integer implicitly. "12" works, but "abc" throws
                ' and comes back as a ! reply through the Catch.
                Dim cn As Integer = rp(2)
                Dim fm1 As String = rp(3)
                Dim fm2 As String = rp(4)
                Dim fpc As String = rp(5)
                Dim fm As String = rp(6)
                Dim fsp As String = rp(7)
                Dim tm1 As String = rp(8)
                Dim tm2 As String = rp(9)
                Dim tpc As String = rp(10)
                Dim tmsg As String = rp(11)
                Dim po As String = rp(12)
                s = SetPricefromMatrix(pd, cn, fm1, fm2, _
                                       fpc, fm, fsp, _
                                       tm1, tm2, tpc, tmsg, po)
                threadResult = s
                Return s
            End If
            'updateProductFromReferenceDX(ByVal pd As String, ByVal prid As Integer, ByVal uid As String, Optional ByVal une As String = "", Optional ByVal old As String = "") As String 
            If f = "updateproductfromreferencedx" Then
                Dim pd As String = rp(1)
                ' prid is converted to Integer in the same implicit way as cn in
                ' setpricefrommatrix.
                Dim prid As Integer = rp(2)
                Dim uid As String = rp(3)
                Dim une As String = rp(4)
                Dim old As String = rp(5)
                s = UpdateProductFromReferenceDX(pd, prid, uid, une, old)
                threadResult = s
                Return s
            End If
            ' getproductmatchesfromreferencedx and updateproductmatchesfromreferencedx, below,
            ' both take the folder first and une last.
            If f = "getproductmatchesfromreferencedx" Then
                Dim pd As String = rp(1)
                Dim uid As String = rp(2)
                Dim une As String = rp(3)
                s = getProductMatchesFromReferenceDX(pd, uid, une)
                threadResult = s
                Return s
            End If
            If f = "updateproductmatchesfromreferencedx" Then
                Dim pd As String = rp(1)
                Dim arr As String = rp(2)
                Dim une As String = rp(3)
                s = updateProductMatchesFromReferenceDX(pd, arr, une)
                threadResult = s
                Return s
            End If
            If f = "deletereferenceproducts" Then
                Dim pd As String = rp(1)
                Dim glq As String = rp(2)
                s = DeleteReferenceProducts(pd, glq)
                threadResult = s
                Return s
            End If
            ' FileOrDeleteInactiveProducts needs three positions.
            If f = "fileordeleteinactiveproducts" Then
                Dim pd As String = rp(1)
                ' cpbf is converted implicitly and does not go through fnTrue. "True" and "False"
                ' convert directly, a numeric string becomes True unless it is zero, and other
                ' text throws into the Catch.
                Dim cpbf As Boolean = rp(2)

                Dim febs As String = rp(3)
                s = FileOrDeleteInactiveProducts(pd, cpbf, febs)
                threadResult = s
                Return s
            End If
            ' deleterecordsbyfilter passes its four text positions through unchanged.
            If f = "deleterecordsbyfilter" Then
                Dim pd As String = rp(1)
                Dim fil As String = rp(2)
                Dim tab As String = rp(3)
                Dim bfs As String = rp(4)
                s = DeleteRecordsByFilter(pd, fil, tab, bfs)
                threadResult = s
                Return s
            End If
            ' cn and un are optional and default to 0 and "". cn is narrowed from Val.
            If f = "generateproductcategoriesdx" Then
                Dim pc As String = rp(1)
                Dim pd As String = rp(2)
                Dim c As String = rp(3)
                Dim cn As Integer = 0
                If av > 4 Then cn = Val(rp(4))
                Dim un As String = ""
                If av > 5 Then un = rp(5)
                s = generateproductcategoriesdx(pc, pd, c, cn, un)
                threadResult = s
                Return s
            End If
            ' This branch follows the same optional pattern as the one above, one position
            ' earlier: cn at rp(3) and un at rp(4).
            If f = "generatecustomerrewardsdx" Then
                Dim spc As String = rp(1)
                Dim pd As String = rp(2)
                Dim cn As Integer = 0
                If av > 3 Then cn = Val(rp(3))
                Dim un As String = ""
                If av > 4 Then un = rp(4)
                s = generateCustomerRewardsDX(spc, pd, cn, un)
                threadResult = s
                Return s
            End If
            ' All fourteen positions are required.
            If f = "applyfutureprices" Then
                Dim pd As String = rp(1)
                ' procn is converted implicitly to Integer.
                Dim procn As Integer = rp(2)
                Dim spc As String = rp(3)
                Dim dt As String = rp(4)
                Dim dsc As String = rp(5)
                Dim rew As String = rp(6)
                Dim con As String = rp(7)
                ' The seven flags in rp(8) to rp(14) all go through fnTrue.
                Dim spr As Boolean = fnTrue(rp(8))
                Dim spu As Boolean = fnTrue(rp(9))
                Dim adj As Boolean = fnTrue(rp(10))
                Dim sop As Boolean = fnTrue(rp(11))
                Dim spc3 As Boolean = fnTrue(rp(12))
                Dim rec As Boolean = fnTrue(rp(13))
                Dim apg As Boolean = fnTrue(rp(14))
                s = ApplyFuturePrices(pd, procn, spc, dt, dsc, rew, con, spr, _
                                               spu, adj, sop, spc3, rec, apg)
                threadResult = s
                Return s
            End If
            'repriceProducts(ByVal pd As String, ByVal iu As String, ByVal miu As String, ByVal refc As String, Optional ByVal fil As String = "", Optional ByVal markup As Double = 0, Optional ByVal ppc As Double = 0) As String
            If f = "repriceproducts" Then
                Dim pd As String = rp(1)
                Dim iu As String = rp(2)
                Dim miu As String = rp(3)
                Dim refc As String = rp(4)
                Dim fil As String = ""
                Dim markup As Double = 0
                Dim ppc As Double = 0
                If av > 5 Then fil = rp(5)
                If av > 6 Then markup = Val(rp(6))
                If av > 7 Then ppc = Val(rp(7))
                s = repriceProducts(pd, iu, miu, refc, fil, markup, ppc)
                threadResult = s
                Return s
            End If
            ' This branch calls updatePercPriceChange, whose name has no DX suffix, with the
            ' folder first and the reference code last.
            If f = "updatepercpricechangedx" Then
                Dim pd As String = rp(1)
                Dim top As String = rp(2)
                Dim vl As String = rp(3)
                Dim rfc As String = rp(4)
                s = updatePercPriceChange(pd, top, vl, rfc)
                threadResult = s
                Return s
            End If
            ' fn defaults to the main database file name when rp(4) is absent.
            If f = "updatebulkchangedx" Then
                Dim pd As String = rp(1)
                Dim un As String = rp(2)
                Dim fs As String = rp(3)
                Dim fn As String = "pbs.mdb"
                If av > 4 Then fn = rp(4)
                s = updateBulkChange(pd, un, fs, fn)
                threadResult = s
                Return s
            End If
            ' The flag at rp(3) goes through fnTrue.
            If f = "addpartnumber" Then
                Dim pd As String = rp(1)
                Dim pn As String = rp(2)
                Dim cpbf As Boolean = fnTrue(rp(3))
                s = addPartNumber(pd, pn, cpbf)
                threadResult = s
                Return s
            End If
            ' deletecustomer, deletesupplier and deleteproduct all take the folder first and the
            ' record key second.
            If f = "deletecustomer" Then
                Dim pd As String = rp(1)
                Dim pn As String = rp(2)
                s = deleteCustomer(pd, pn)
                threadResult = s
                Return s
            End If
            If f = "deletesupplier" Then
                Dim pd As String = rp(1)
                Dim pn As String = rp(2)
                s = deleteSupplier(pd, pn)
                threadResult = s
                Return s
            End If
            If f = "deleteproduct" Then
                Dim pd As String = rp(1)
                Dim pn As String = rp(2)
                s = deleteProduct(pd, pn)
                threadResult = s
                Return s
            End If
            'current versions to handle accented characters
            If f = "updatetransactiondx" Then
                ' rs is the record text. It is decoded in the two steps below before the call.
                Dim rs As String = rp(1)
                Dim uid As String = rp(2)
                Dim pd As String = rp(3)
                ' Only the exact value "p" is expanded to the default data folder. An empty folder
                ' is passed on as it is.
                If pd = "p" Then pd = "c:\pbsvb"
                ' Each ^ becomes & and each backtick becomes <. For example, "a^b`c" becomes
                ' "a&b<c", and text that already holds & or < passes through unchanged.
                rs = rs.Replace("^", "&")
                rs = rs.Replace("`", "<")
                Dim act As String = ""
                ' act is read only when av > 4 and gets the same two replacements. Otherwise it is
                ' sent as an empty string.
                If av > 4 Then 'newer versions
                    act = rp(4)
                    act = act.Replace("^", "&")
                    act = act.Replace("`", "<")
                End If
                s = UpdateTransactionDX(rs, uid, pd, act)
                threadResult = s
                Return s
            End If
            ' createappcachemanifest takes the list first and the folder second.
            If f = "createappcachemanifest" Then
                Dim plist As String = rp(1)
                Dim pd As String = rp(2)
                s = createAppCacheManifest(plist, pd)
                threadResult = s
                Return s
            End If
            ' updatetablesdx needs five positions. Only the folder gets the "p" expansion.
            If f = "updatetablesdx" Then
                Dim rs As String = rp(1)
                Dim t As String = rp(2)
                Dim uid As String = rp(3)
                Dim pd As String = rp(4)
                If pd = "p" Then pd = "c:\pbsvb"
                Dim dbn As String = rp(5)
                s = UpdateTablesDX(rs, t, uid, pd, dbn)
                threadResult = s
                Return s
            End If
            ' The record text here gets no ^ or backtick replacement, unlike updatetransactiondx.
            If f = "updatepartlistdx" Then
                Dim rs As String = rp(1)
                Dim pd As String = rp(2)
                If pd = "p" Then pd = "c:\pbsvb"
                s = UpdatePartListDX(rs, pd)
                threadResult = s
                Return s
            End If
            ' assignnextbarcode takes the folder and the database name.
            If f = "assignnextbarcode" Then
                Dim pd As String = rp(1)
                Dim dbn As String = rp(2)

                s = assignNextBarcode(pd, dbn)
                threadResult = s
                Return s
            End If
            ' getpartscatalogdatadx calls getPartsCatalogData with rp(1) and rp(2).
            If f = "getpartscatalogdatadx" Then
                Dim pn As String = rp(1)
                Dim pc As String = rp(2)
                s = getPartsCatalogData(pn, pc)
                threadResult = s
                Return s
            End If
            If f = "getwebdata" Then
                Dim pd As String = rp(1)
                s = getWebData(pd)
                threadResult = s
                Return s
            End If
            ' getrdlfile takes a file name, and getrdlfilelist below takes a prefix.
            If f = "getrdlfile" Then
                Dim fn As String = rp(1)
                s = getRDLFile(fn)
                threadResult = s
                Return s
            End If
            If f = "getrdlfilelist" Then
                Dim pre As String = rp(1)
                s = getRDLFileList(pre)
                threadResult = s
                Return s
            End If
            ' fns defaults to True when rp(3) is not sent.
            If f = "getfilelist" Then
                Dim pd As String = rp(1)
                Dim typ As String = rp(2)
                Dim fns As Boolean = True
                If av > 3 Then fns = fnTrue(rp(3))
                s = getFileList(pd, typ, fns)
                threadResult = s
                Return s
            End If
            ' deletefiles, uploadfile and downloadfile each pass their positions straight through.
            ' uploadfile carries its data as text in rp(3).
            If f = "deletefiles" Then
                Dim pd As String = rp(1)
                Dim fn As String = rp(2)
                s = deleteFiles(pd, fn)
                threadResult = s
                Return s
            End If
            If f = "uploadfile" Then
                Dim pd As String = rp(1)
                Dim fn As String = rp(2)
                Dim data As String = rp(3)
                s = uploadFile(pd, fn, data)
                threadResult = s
                Return s
            End If
            If f = "downloadfile" Then
                Dim pre As String = rp(1)
                Dim fn As String = rp(2)
                s = downloadFile(pre, fn)
                threadResult = s
                Return s
            End If
            ' fct is required. prp is read whenever a sixth entry exists, by the rp.Length rule.
            If f = "getfieldlist" Then
                Dim pd As String = rp(1)
                Dim db As String = rp(2)
                Dim t As String = rp(3)
                Dim fct As Boolean = fnTrue(rp(4))
                Dim prp As Boolean = False
                If rp.Length > 5 Then prp = fnTrue(rp(5))

                s = GetFieldList(pd, db, t, fct, prp)
                threadResult = s
                Return s
            End If

            ' insertmultitabledata needs four positions, with the folder first.
            If f = "insertmultitabledata" Then
                Dim pd As String = rp(1)
                Dim tbs As String = rp(2)
                Dim dbn As String = rp(3)
                Dim str As String = rp(4)
                s = insertMultiTableData(pd, tbs, dbn, str)
                threadResult = s
                Return s
            End If
            ' All eight positions are required. Only prp is converted, through fnTrue.
            If f = "insertuidtabledata" Then
                Dim pd As String = rp(1)
                Dim t As String = rp(2)
                Dim db As String = rp(3)
                Dim dbn As String = rp(4)
                Dim tbs As String = rp(5)
                Dim pbs As String = rp(6)
                Dim suid As String = rp(7)
                Dim prp As Boolean = fnTrue(rp(8))
                s = insertUIDTableData(pd, t, db, dbn, tbs, pbs, suid, prp)
                threadResult = s
                Return s
            End If
            ' Here both "p" and an empty value expand to the defaults, for the folder and for the
            ' database. Many other branches expand only "p" for the folder.
            If f = "getfieldsdx" Then
                Dim t As String = rp(1)
                Dim pd As String = rp(2)
                Dim db As String = rp(3)
                If pd = "p" Or pd = "" Then pd = "c:\pbsvb"
                If db = "p" Or db = "" Then db = "pbs.mdb"
                s = GetFieldsDX(t, pd, db)
                threadResult = s
                Return s
            End If
            ' checkformuladx gives the folder the same two-way default.
            If f = "checkformuladx" Then
                Dim rs As String = rp(1)
                Dim pd As String = rp(2)

                If pd = "p" Or pd = "" Then pd = "c:\pbsvb"
                s = checkFormula(rs, pd)
                threadResult = s
                Return s
            End If
            ' This branch uses the same default rules as getfieldsdx, with rs in place of the
            ' table name.
            If f = "gettablefieldsdx" Then
                Dim rs As String = rp(1)
                Dim pd As String = rp(2)
                Dim db As String = rp(3)
                If pd = "p" Or pd = "" Then pd = "c:\pbsvb"
                If db = "p" Or db = "" Then db = "pbs.mdb"
                s = GetTableFieldsDX(rs, pd, db)
                threadResult = s
                Return s
            End If
            ' The file default here also accepts "p" or an empty value, but no other shorthand
            ' codes and no ".mdb" suffix.
            If f = "createtablecommand" Then ' createtablecommand(t, pd, fn) As String
                Dim t As String = rp(1)
                Dim pd As String = rp(2)
                Dim fn As String = rp(3)
                If pd = "p" Or pd = "" Then pd = "c:\pbsvb"
                If fn = "p" Or fn = "" Then fn = "pbs.mdb"
                s = CreateTableCommand(t, pd, fn)
                threadResult = s
                Return s
            End If
            ' The file name is normalised: "p" or "" gives the main database, "o" and "r" give the
            ' two other named files, and any other name gets ".mdb" added. For example, "stock"
            ' becomes "stock.mdb", while "pbs.old" is kept as it is.
            If f = "getdx" Then 'GetDX(ByVal cs As String, ByVal pd As String, ByVal fn As String) As String
                Dim t As String = rp(1)
                Dim pd As String = rp(2)
                Dim fn As String = rp(3)
                If fn = "p" Or fn = "" Then fn = "pbs.mdb"
                If fn = "o" Then fn = "pbo.mdb" 'this hack is necessary until earlier client versions are changed
                If fn = "r" Then fn = "pbsref.mdb"
                ' The name is lower-cased only for the test. "STOCK.MDB" already contains ".mdb"
                ' and is passed on unchanged.
                If InStr(LCase(fn), ".mdb") = 0 And InStr(LCase(fn), ".old") = 0 Then fn = fn & ".mdb"
                If pd = "p" Then pd = "c:\pbsvb"
                s = GetDX(t, pd, fn)
                threadResult = s
                Return s
            End If
            ' getpdx uses the same normalisation as getdx and then calls GetPDX.
            If f = "getpdx" Then
                Dim t As String = rp(1)
                Dim pd As String = rp(2)
                Dim fn As String = rp(3)
                If fn = "p" Or fn = "" Then fn = "pbs.mdb"
                If fn = "o" Then fn = "pbo.mdb" 'this hack is necessary until earlier client versions are changed
                If fn = "r" Then fn = "pbsref.mdb"
                If InStr(LCase(fn), ".mdb") = 0 And InStr(LCase(fn), ".old") = 0 Then fn = fn & ".mdb"
                If pd = "p" Then pd = "c:\pbsvb"
                s = GetPDX(t, pd, fn)
                threadResult = s
                Return s
            End If
            ' changepartnumber, changecustcode and changerego all read the old value, the new
            ' value, a flag and the folder, in that order.
            If f = "changepartnumber" Then
                Dim oldu As String = rp(1)
                Dim unew As String = rp(2)
                Dim cpbf As Boolean = fnTrue(rp(3))
                Dim pd As String = rp(4)
                s = changePartNumber(oldu, unew, cpbf, pd)
                threadResult = s
                Return s
            End If
            If f = "changecustcode" Then
                Dim oldid As String = rp(1)
                Dim newvl As String = rp(2)
                Dim cpbf As Boolean = fnTrue(rp(3))
                Dim pd As String = rp(4)
                s = changeCustCode(oldid, newvl, cpbf, pd)
                threadResult = s
                Return s
            End If
            If f = "changerego" Then
                Dim oldid As String = rp(1)
                Dim newvl As String = rp(2)
                Dim cpbf As Boolean = fnTrue(rp(3))
                Dim pd As String = rp(4)
                s = changeRego(oldid, newvl, cpbf, pd)
                threadResult = s
                Return s
            End If
            ' changesuppcode takes the folder first, then two old/new code pairs. The pairs sit at
            ' rp(2) and rp(3) and at rp(6) and rp(7), with two flags between them.
            If f = "changesuppcode" Then
                Dim pd As String = rp(1)
                Dim oldid9 As String = rp(2)
                Dim newvl9 As String = rp(3)
                Dim cpbf As Boolean = fnTrue(rp(4))
                Dim chpb As Boolean = fnTrue(rp(5))
                Dim oldid6 As String = rp(6)
                Dim newvl6 As String = rp(7)
                s = changeSuppCode(pd, oldid9, newvl9, cpbf, chpb, oldid6, newvl6)
                threadResult = s
                Return s
            End If
            If f = "getpbsdatadx" Then
                Dim ss As New Stopwatch 'HACK FOR DEBUGGING
                ss.Start()
                ' The file name gets the same shorthand expansion as getdx.
                Dim t As String = rp(1)
                Dim pd As String = rp(2)
                Dim fn As String = rp(3)
                If fn = "p" Or fn = "" Then fn = "pbs.mdb"
                If fn = "o" Then fn = "pbo.mdb" 'this hack is necessary until earlier client versions are changed
                If fn = "r" Then fn = "pbsref.mdb"
                If InStr(LCase(fn), ".mdb") = 0 And InStr(LCase(fn), ".old") = 0 Then fn = fn & ".mdb"
                If pd = "p" Then pd = "c:\pbsvb"
                Dim cn As String = ""
                Dim x As Boolean = False
                Dim dp As Integer = 0
                Dim scn As String = ""
                Dim ucnd As String = ""
                Dim spck As Boolean = False
                ' dp, x, scn, ucnd and spck are all optional, and each needs the ones before it.
                ' Their defaults are 0, False, "", "" and False, and scn and ucnd are trimmed.
                If av > 4 Then dp = Val(rp(4))
                If av > 5 Then x = fnTrue(rp(5))
                If av > 6 Then scn = Trim(rp(6))
                If av > 7 Then ucnd = Trim(rp(7))
                If av > 8 Then spck = fnTrue(rp(8)) 'nothing Is passing it!
                ' The ninth argument is always an empty string from this route.
                s = GetPBSDataDX(t, pd, fn, dp, x, scn, ucnd, spck, "")
                ' A reply that starts with ! leads to one retry after Delay(). The second reply is
                ' returned whatever it holds, so there is never more than one retry.
                If Mid(s, 1, 1) = "!" Then
                    Delay()
                    s = GetPBSDataDX(t, pd, fn, dp, x, scn, ucnd, spck, "")
                End If

                ss.Stop()
                threadResult = s
                Return s
            End If
            ' Only rs gets the ^ and backtick replacements. The file, folder, table and user are
            ' passed on as sent.
            If f = "getxdx" Then
                Dim rs As String = rp(1)
                rs = rs.Replace("^", "&")
                rs = rs.Replace("`", "<")
                Dim fn As String = rp(2)
                Dim pd As String = rp(3)
                Dim t As String = rp(4)
                Dim un As String = rp(5)
                s = GetXDX(rs, fn, pd, t, un)
                threadResult = s
                Return s
            End If
            ' All six positions are required. rp(6) goes to the method's last parameter.
            If f = "getdatabymonthdx" Then ' getDataByMonthDX(ByVal t As String, ByVal pd As String, ByVal fd As String, ByVal tpd As String, ByVal yar As String, Optional ByVal gear As String = "") As String
                Dim t As String = rp(1)
                Dim pd As String = rp(2)
                Dim fpd As String = rp(3)
                Dim tpd As String = rp(4)
                Dim ya As String = rp(5)
                Dim grp As String = rp(6)
                s = GetDataByMonthDX(t, pd, fpd, tpd, ya, grp)
                threadResult = s
                Return s
            End If
            ' The file name is normalised here, but the folder is not expanded from "p".
            If f = "updatepbsdatadx" Then
                Dim rs As String = rp(1)
                Dim uid As String = rp(2)
                Dim pd As String = rp(3)
                Dim fn As String = rp(4)
                If fn = "p" Or fn = "" Then fn = "pbs.mdb"
                If fn = "o" Then fn = "pbo.mdb" 'this hack is necessary until earlier client versions are changed
                If fn = "r" Then fn = "pbsref.mdb"
                If InStr(LCase(fn), ".mdb") = 0 And InStr(LCase(fn), ".old") = 0 Then fn = fn & ".mdb"
                Dim dbn As String = ""
                ' dbn and spck are optional and default to "" and False. The method's last two
                ' parameters are always "" and False.
                If av > 5 Then dbn = Trim(rp(5))
                Dim spck As Boolean = False
                If av > 6 Then spck = fnTrue(rp(6))
                s = UpdatePBSDataDX(rs, uid, pd, fn, dbn, spck, "", False)
                ' One retry after Delay(), under the same rule as getpbsdatadx.
                If Mid(s, 1, 1) = "!" Then
                    Delay()
                    s = UpdatePBSDataDX(rs, uid, pd, fn, dbn, spck, "", False)
                End If
                threadResult = s
                Return s
            End If
            ' Both request names reach this branch. The file name is passed on as sent, with no
            ' shorthand expansion and no retry.
            If f = "updatepbsdatacdx" Or f = "updatecdx" Then
                Dim rs As String = rp(1)
                Dim uid As String = rp(2)
                Dim pd As String = rp(3)
                Dim fn As String = rp(4)

                Dim dbn As String = ""
                If av > 5 Then dbn = Trim(rp(5))
                Dim spck As Boolean = False
                If av > 6 Then spck = fnTrue(rp(6))
                s = UpdatePBSDataCDX(rs, uid, pd, fn, dbn, spck)
                threadResult = s
                Return s
            End If
            ' This request name maps to NextNumberSeriesDAO, with a fixed False as its fourth
            ' argument.
            If f = "getnextnumberseriesdx" Then
                Dim t As String = rp(1)
                Dim fld As String = rp(2)
                Dim pd As String = rp(3)
                s = NextNumberSeriesDAO(t, fld, pd, False)
                threadResult = s
                Return s
            End If
            ' The flag at rp(2) goes through fnTrue, and the same holds for getnextsuppliercode
            ' below.
            If f = "getnextcustcode" Then
                Dim pd As String = rp(1)
                Dim glyc As Boolean = fnTrue(rp(2))
                s = getNextCustCode(pd, glyc)
                threadResult = s
                Return s
            End If
            If f = "getnextsuppliercode" Then
                Dim pd As String = rp(1)
                Dim gnd As Boolean = fnTrue(rp(2))
                s = getNextSupplierCode(pd, gnd)
                threadResult = s
                Return s
            End If
            ' generateorderdx maps to GenerateSupplierOrder.
            If f = "generateorderdx" Then
                Dim x As String = rp(1)
                Dim t As String = rp(2)
                Dim pd As String = rp(3)
                s = GenerateSupplierOrder(x, t, pd)
                threadResult = s
                Return s
            End If
            ' generatebranchtransferdx maps to GenerateBranchTransfer and needs four positions.
            If f = "generatebranchtransferdx" Then
                Dim x As String = rp(1)
                Dim bk As String = rp(2)
                Dim t As String = rp(3)
                Dim pd As String = rp(4)
                s = GenerateBranchTransfer(x, bk, t, pd)
                threadResult = s
                Return s
            End If
            ' fld and cat are optional and default to 0 and "".
            If f = "generateminmaxlevelsdx" Then
                Dim cs As String = rp(1)
                Dim t As String = rp(2)
                Dim pd As String = rp(3)
                Dim fld As Integer = 0
                If av > 4 Then fld = Val(rp(4))
                Dim cat As String = ""
                If av > 5 Then cat = rp(5)
                s = GenerateMinMaxLevels(cs, t, pd, fld, cat)
                threadResult = s
                Return s
            End If
            If f = "getproductdatadx" Then 'OK!!
                Dim strm As String = rp(1)
                Dim ord As String = rp(2)
                ' s1 and p0 are converted implicitly to Integer, so non-numeric text throws into
                ' the Catch.
                Dim s1 As Integer = rp(3)
                Dim p0 As Integer = rp(4)
                Dim pd As String = rp(5)
                Dim fn As String = rp(6)
                If fn = "p" Or fn = "" Then fn = "pbs.mdb"
                If fn = "o" Then fn = "pbo.mdb" 'this hack is necessary until earlier client versions are changed
                If fn = "r" Then fn = "pbsref.mdb"
                If InStr(LCase(fn), ".mdb") = 0 And InStr(LCase(fn), ".old") = 0 Then fn = fn & ".mdb"
                If pd = "p" Then pd = "c:\pbsvb"
                ' rp(7) to rp(12) are all required. Three flags go through fnTrue and three text
                ' values are trimmed.
                Dim pck As String = Trim(rp(7)) 'this is difficult to make sense of because we are trying to pick specific rows 
                Dim dfi As Boolean = fnTrue(rp(8))
                Dim fl As Boolean = fnTrue(rp(9))
                Dim act As Boolean = fnTrue(rp(10))
                Dim lod As String = Trim(rp(11)) 'line of data
                Dim fld As String = Trim(rp(12)) 'list of fields
                Dim cf As String = "" 'comparison field
                ' cf is optional and trimmed, and it defaults to "".
                If av > 13 Then cf = Trim(rp(13))
                s = GetProductDataDX(strm, ord, s1, p0, pd, fn, pck, dfi, fl, act, lod, fld, cf)
                ' A retry after Delay() happens only when lod is empty. When a line of data was
                ' sent, a ! reply is returned straight away without a second call.
                If Mid(s, 1, 1) = "!" Then
                    If lod = "" Then
                        Delay()
                        s = GetProductDataDX(strm, ord, s1, p0, pd, fn, pck, dfi, fl, act, lod, fld, cf)
                    End If
                End If
                threadResult = s
                Return s
            End If
            ' getcustomerdatadx uses the same layout as getproductdatadx but has no flags. Its
            ' fields are at rp(8) and its optional cf is at rp(9).
            If f = "getcustomerdatadx" Then
                Dim strm As String = rp(1)
                Dim ord As String = rp(2)
                Dim s1 As Integer = rp(3)
                Dim p0 As Integer = rp(4)
                Dim pd As String = rp(5)
                Dim fn As String = rp(6)
                If fn = "p" Or fn = "" Then fn = "pbs.mdb"
                If fn = "o" Then fn = "pbo.mdb" 'this hack is necessary until earlier client versions are changed
                If fn = "r" Then fn = "pbsref.mdb"
                If InStr(LCase(fn), ".mdb") = 0 And InStr(LCase(fn), ".old") = 0 Then fn = fn & ".mdb"
                If pd = "p" Then pd = "c:\pbsvb"

                Dim pck As String = Trim(rp(7))
                Dim fld As String = Trim(rp(8))
                Dim cf As String = "" 'comparison field
                If av > 9 Then cf = Trim(rp(9))
                s = GetCustomerDataDX(strm, ord, s1, p0, pd, fn, pck, fld, cf)
                If Mid(s, 1, 1) = "!" Then
                    ' The retry happens only when pck is empty, as in the supplier branch below.
                    If pck = "" Then
                        Delay()
                        s = GetCustomerDataDX(strm, ord, s1, p0, pd, fn, pck, fld, cf)
                    End If
                End If
                threadResult = s
                Return s
            End If
            ' getsupplierdatadx has no comparison field, so rp(8) is its last position.
            If f = "getsupplierdatadx" Then
                Dim strm As String = rp(1)
                Dim ord As String = rp(2)
                Dim s1 As Integer = rp(3)
                Dim p0 As Integer = rp(4)
                Dim pd As String = rp(5)
                Dim fn As String = rp(6)
                If fn = "p" Or fn = "" Then fn = "pbs.mdb"
                If fn = "o" Then fn = "pbo.mdb" 'this hack is necessary until earlier client versions are changed
                If fn = "r" Then fn = "pbsref.mdb"
                If InStr(LCase(fn), ".mdb") = 0 And InStr(LCase(fn), ".old") = 0 Then fn = fn & ".mdb"
                If pd = "p" Then pd = "c:\pbsvb"
                Dim pck As String = Trim(rp(7))
                Dim fld As String = Trim(rp(8))
                s = GetSupplierDataDX(strm, ord, s1, p0, pd, fn, pck, fld)
                If Mid(s, 1, 1) = "!" Then
                    If pck = "" Then
                        Delay()
                        s = GetSupplierDataDX(strm, ord, s1, p0, pd, fn, pck, fld)
                    End If
                End If
                threadResult = s
                Return s
            End If
            ' The file name is normalised as in getdx, but the folder is not expanded from "p".
            If f = "updatepdx" Then 'UpdatePDX(ByVal ln As String, ByVal rw As String, ByVal pd As String, ByVal f As String) 
                Dim ln As String = rp(1)
                Dim rw As String = rp(2)
                Dim pd As String = rp(3)
                Dim fn As String = rp(4)
                If fn = "p" Or fn = "" Then fn = "pbs.mdb"
                If fn = "o" Then fn = "pbo.mdb" 'this hack is necessary until earlier client versions are changed
                If fn = "r" Then fn = "pbsref.mdb"
                If InStr(LCase(fn), ".mdb") = 0 And InStr(LCase(fn), ".old") = 0 Then fn = fn & ".mdb"
                s = UpdatePDX(ln, rw, pd, fn)
                threadResult = s
                Return s
            End If
            ' getpbsfield, updatepbsfield and deletepbsfield all start with folder, database,
            ' table and un. They then add one, three or one more positions.
            If f = "getpbsfield" Then
                Dim pd As String = rp(1)
                Dim db As String = rp(2)
                Dim t As String = rp(3)
                Dim un As String = rp(4)
                Dim fl As String = rp(5)
                Dim dbn As String = rp(6)
                s = GetPBSField(pd, db, t, un, fl, dbn)
                threadResult = s
                Return s
            End If
            If f = "updatepbsfield" Then 'UpdatePBSField(ByVal pd As String, ByVal db As String, ByVal t As String, ByVal un As String, ByVal f As String, ByVal w As String, ByVal v As String) 
                Dim pd As String = rp(1)
                Dim db As String = rp(2)
                Dim t As String = rp(3)
                Dim un As String = rp(4)
                Dim fld As String = rp(5)
                Dim w As String = rp(6)
                Dim v As String = rp(7)
                s = UpdatePBSField(pd, db, t, un, fld, w, v)
                threadResult = s
                Return s
            End If
            If f = "deletepbsfield" Then 'DeletePBSField(ByVal pd As String, ByVal db As String, ByVal t As String, ByVal un As String, ByVal f As String) 'As String
                Dim pd As String = rp(1)
                Dim db As String = rp(2)
                Dim t As String = rp(3)
                Dim un As String = rp(4)
                Dim fld As String = rp(5)
                s = DeletePBSField(pd, db, t, un, fld)
                threadResult = s
                Return s
            End If
            ' updatekeyvalues needs seven positions, all text and passed through unchanged.
            If f = "updatekeyvalues" Then
                Dim pd As String = rp(1)
                Dim db As String = rp(2)
                Dim s1 As String = rp(3)
                Dim s2 As String = rp(4)
                Dim t As String = rp(5)
                Dim u As String = rp(6)
                Dim v As String = rp(7)
                s = UpdateKeyValues(pd, db, s1, s2, t, u, v)
                threadResult = s
                Return s
            End If
            ' getmyrpt, updatemyrpt and deletemyrpt share folder, database, table and view as
            ' their first four positions.
            If f = "getmyrpt" Then
                Dim pd As String = rp(1)
                Dim db As String = rp(2)
                Dim t As String = rp(3)
                Dim vw As String = rp(4)
                s = GetMyRpt(pd, db, t, vw)
                threadResult = s
                Return s
            End If
            If f = "updatemyrpt" Then
                Dim pd As String = rp(1)
                Dim db As String = rp(2)
                Dim t As String = rp(3)
                Dim vw As String = rp(4)
                Dim u As String = rp(5)
                Dim v As String = rp(6)
                s = UpdateMyRpt(pd, db, t, vw, u, v)
                threadResult = s
                Return s
            End If
            If f = "deletemyrpt" Then 'DeleteMyRpt(ByVal pd As String, ByVal db As String, ByVal t As String, ByVal vw As String) As String
                Dim pd As String = rp(1)
                Dim db As String = rp(2)
                Dim t As String = rp(3)
                Dim vw As String = rp(4)
                s = DeleteMyRpt(pd, db, t, vw)
                threadResult = s
                Return s
            End If
            If f = "updatereportdx" Then 'UpdateReportDX(ByVal rs As String, ByVal ui As String, ByVal pd As String, Optional ByVal fn As String = "pbs.mdb") As String
                Dim rs As String = rp(1)
                Dim uid As String = rp(2)

                Dim pd As String = rp(3)
                ' The same file-name normalisation as getdx, but the folder is passed on without
                ' the "p" expansion.
                Dim fn As String = rp(4)
                If fn = "p" Or fn = "" Then fn = "pbs.mdb"
                If fn = "o" Then fn = "pbo.mdb"
                If fn = "r" Then fn = "pbsref.mdb"
                If InStr(LCase(fn), ".mdb") = 0 And InStr(LCase(fn), ".old") = 0 Then _
                    fn = fn & ".mdb"
                s = UpdateReportDX(rs, uid, pd, fn)
                threadResult = s
                Return s
            End If
            ' updatesql, updatesqldx and updateremotesql read the same layout. The SQL text comes
            ' first, then folder, file and optional dbn and spck. Each method's last argument is
            ' always "".
            If f = "updatesql" Then
                Dim sql As String = rp(1)
                Dim pd As String = rp(2)
                Dim fn As String = rp(3)
                If fn = "p" Or fn = "" Then fn = "pbs.mdb"
                If fn = "o" Then fn = "pbo.mdb"
                If fn = "r" Then fn = "pbsref.mdb"
                If InStr(LCase(fn), ".mdb") = 0 And InStr(LCase(fn), ".old") = 0 Then _
                    fn = fn & ".mdb"
                Dim dbn As String = ""
                If av > 4 Then dbn = rp(4)
                Dim spck As Boolean = False
                If av > 5 Then spck = fnTrue(rp(5))
                s = UpdateSQL(sql, pd, fn, dbn, spck, "")
                threadResult = s
                Return s
            End If

            If f = "updatesqldx" Then
                Dim sql As String = rp(1)
                Dim pd As String = rp(2)
                Dim fn As String = rp(3)
                If fn = "p" Or fn = "" Then fn = "pbs.mdb"
                If fn = "o" Then fn = "pbo.mdb"
                If fn = "r" Then fn = "pbsref.mdb"
                If InStr(LCase(fn), ".mdb") = 0 And InStr(LCase(fn), ".old") = 0 Then _
                    fn = fn & ".mdb"
                Dim dbn As String = ""
                If av > 4 Then dbn = rp(4)
                Dim spck As Boolean = False
                If av > 5 Then spck = fnTrue(rp(5))
                s = UpdateSQLDX(sql, pd, fn, dbn, spck, "")
                threadResult = s
                Return s
            End If
            If f = "updateremotesql" Then
                Dim sql As String = rp(1)
                Dim pd As String = rp(2)
                Dim fn As String = rp(3)
                If fn = "p" Or fn = "" Then fn = "pbs.mdb"
                If fn = "o" Then fn = "pbo.mdb"
                If fn = "r" Then fn = "pbsref.mdb"
                If InStr(LCase(fn), ".mdb") = 0 And InStr(LCase(fn), ".old") = 0 Then _
                    fn = fn & ".mdb"
                Dim dbn As String = ""
                If av > 4 Then dbn = rp(4)
                Dim spck As Boolean = False
                If av > 5 Then spck = fnTrue(rp(5))
                s = updateRemoteSQL(sql, pd, fn, dbn, spck, "")
                threadResult = s
                Return s
            End If
            ' The file name here is passed on as sent, and uid is optional.
            If f = "insertdatasql" Then
                Dim sql As String = rp(1)
                Dim t As String = rp(2)
                Dim pd As String = rp(3)
                Dim fn As String = rp(4)
                Dim uid As String = ""
                If av > 5 Then uid = rp(5)
                s = InsertDataSQL(sql, t, pd, fn, uid)
                threadResult = s
                Return s
            End If
            ' rebalanceproducts and calcproductreconciliation each take one name and then the
            ' folder.
            If f = "rebalanceproducts" Then
                Dim bk As String = rp(1)
                Dim pd As String = rp(2)
                s = RebalanceProducts(bk, pd)
                threadResult = s
                Return s
            End If
            If f = "calcproductreconciliation" Then
                Dim tname As String = rp(1)
                Dim pd As String = rp(2)
                s = CalcProductReconciliation(tname, pd)
                threadResult = s
                Return s
            End If
            ' emaildx maps to emailID and needs six text positions.
            If f = "emaildx" Then
                Dim su As String = rp(1)
                Dim un As String = rp(2)
                Dim pd As String = rp(3)
                Dim ty As String = rp(4)
                Dim x As String = rp(5)
                Dim fl As String = rp(6)
                s = emailID(su, un, pd, ty, x, fl)
                threadResult = s
                Return s
            End If
            ' getcdx normalises the file name like getdx and expands a "p" folder.
            If f = "getcdx" Then
                Dim t As String = rp(1)
                Dim pd As String = rp(2)
                Dim fn As String = rp(3)
                If fn = "p" Or fn = "" Then fn = "pbs.mdb"
                If fn = "o" Then fn = "pbo.mdb"
                If fn = "r" Then fn = "pbsref.mdb"
                If InStr(LCase(fn), ".mdb") = 0 And InStr(LCase(fn), ".old") = 0 Then _
                    fn = fn & ".mdb"
                'this version phone safe
                If pd = "p" Then pd = "c:\pbsvb"
                s = GetCDX(t, pd, fn)
                threadResult = s
                Return s
            End If
            ' This branch tests only for ".mdb", so "x.old" becomes "x.old.mdb" here, unlike
            ' getcdx. getusercdx and getidx below use the same test.
            If f = "getpolpartsdx" Then
                Dim t As String = rp(1)
                Dim pd As String = rp(2)
                Dim fn As String = rp(3)
                If fn = "p" Or fn = "" Then fn = "pbs.mdb"
                If fn = "o" Then fn = "pbo.mdb"
                If fn = "r" Then fn = "pbsref.mdb"
                If InStr(LCase(fn), ".mdb") = 0 Then _
                    fn = fn & ".mdb"
                'this version phone safe
                If pd = "p" Then pd = "c:\pbsvb"
                Dim rw As String = rp(4)
                Dim fl As String = rp(5)
                s = GetPOLPartsDX(t, pd, fn, rw, fl)
                threadResult = s
                Return s
            End If
            If f = "getusercdx" Then
                Dim t As String = rp(1)
                Dim pd As String = rp(2)
                Dim fn As String = rp(3)
                If fn = "p" Or fn = "" Then fn = "pbs.mdb"
                If fn = "o" Then fn = "pbo.mdb"
                If fn = "r" Then fn = "pbsref.mdb"
                If InStr(LCase(fn), ".mdb") = 0 Then _
                    fn = fn & ".mdb"
                'this version phone safe
                If pd = "p" Then pd = "c:\pbsvb"
                s = GetUserCDX(t, pd, fn)
                threadResult = s
                Return s
            End If
            ' The file name is passed on as sent. roh comes from Val, and mkp is Val's number
            ' turned back into text.
            If f = "getcatalogcdx" Then
                Dim t As String = rp(1)
                Dim pd As String = rp(2)
                Dim fn As String = rp(3)
                Dim sr As String = rp(4)
                Dim prd As String = rp(5)
                Dim roh As Integer = Val(rp(6))
                Dim cpbf As Boolean
                ' The If/Else turns whatever fnTrue returns into a plain True or False for cpbf.
                If fnTrue(rp(7)) = True Then cpbf = True Else cpbf = False
                'this version phone safe
                If pd = "p" Then pd = "c:\pbsvb"
                Dim mkp As String = Val(rp(8))
                s = GetCatalogCDX(t, pd, fn, sr, prd, roh, cpbf, mkp)
                threadResult = s
                Return s
            End If
            ' getcatalogrefcdx reads the same eight positions as getcatalogcdx and calls the
            ' reference variant.
            If f = "getcatalogrefcdx" Then
                Dim t As String = rp(1)
                Dim pd As String = rp(2)
                Dim fn As String = rp(3)
                Dim sr As String = rp(4)
                Dim prd As String = rp(5)
                Dim roh As Integer = Val(rp(6))
                Dim cpbf As Boolean
                If fnTrue(rp(7)) = True Then cpbf = True Else cpbf = False
                'this version phone safe
                If pd = "p" Then pd = "c:\pbsvb"
                Dim mkp As String = Val(rp(8))
                s = GetCatalogRefCDX(t, pd, fn, sr, prd, roh, cpbf, mkp)
                threadResult = s
                Return s
            End If
            If f = "getdx" Then
                Dim t As String = rp(1)
                Dim pd As String = rp(2)
                Dim fn As String = rp(3)
                If fn = "p" Or fn = "" Then fn = "pbs.mdb"
                If fn = "o" Then fn = "pbo.mdb" 'this hack is necessary until earlier client versions are changed
                If fn = "r" Then fn = "pbsref.mdb"
                If InStr(LCase(fn), ".mdb") = 0 And InStr(LCase(fn), ".old") = 0 Then fn = fn & ".mdb"
                If pd = "p" Then pd = "c:\pbsvb"
                s = GetDX(t, pd, fn)
                threadResult = s
                Return s
            End If
            If f = "getidx" Then
                ' getidx takes its lookup value first, then the folder and the file.
                Dim p As String = rp(1) 'changed to conform with other parameters
                Dim pd As String = rp(2)
                Dim fn As String = rp(3)
                If fn = "p" Or fn = "" Then fn = "pbs.mdb"
                If fn = "o" Then fn = "pbo.mdb" 'this hack is necessary until earlier client versions are changed
                If fn = "r" Then fn = "pbsref.mdb"
                If InStr(LCase(fn), ".mdb") = 0 Then fn = fn & ".mdb"
                If pd = "p" Then pd = "c:\pbsvb"
                s = GetIDX(p, pd, fn)
                threadResult = s
                Return s
            End If
            ' Only a "p" folder is expanded. The record text is passed on with no character
            ' replacement.
            If f = "updatecustomerorderdx" Then
                Dim rs As String = rp(1)
                Dim pd As String = rp(2)
                If pd = "p" Then pd = "c:\pbsvb"
                s = UpdateCustomerOrderDX(rs, pd)
                threadResult = s
                Return s
            End If
            If f = "addproductsfromreffile" Then
                Dim cs As String = rp(1)
                Dim pd As String = rp(2)
                If pd = "p" Then pd = "c:\pbsvb"
                s = AddProductsFromRefFile(cs, pd)
                threadResult = s
                Return s
            End If
            ' roh comes from Val and narrows to Integer. inc is the flag at rp(6). mkp is Val's
            ' number as text, so "10%" is passed on as "10".
            If f = "getproductpricedx" Then
                Dim u As String = rp(1)
                Dim t As String = rp(2)
                Dim pd As String = rp(3)
                Dim roh As Integer = Val(rp(4))
                Dim hd As String = rp(5)
                Dim inc As Boolean
                If fnTrue(rp(6)) = True Then inc = True Else inc = False
                Dim mkp As String = Val(rp(7))
                If pd = "p" Then pd = "c:\pbsvb"
                s = GetProductPriceDX(u, t, pd, roh, hd, inc, mkp)
                threadResult = s
                Return s
            End If
            ' getproductpricingdx takes the folder first and the customer last.
            If f = "getproductpricingdx" Then
                Dim pd As String = rp(1)
                Dim pc As String = rp(2)
                Dim c As String = rp(3)
                s = GetProductPricingDX(pd, pc, c)
                threadResult = s
                Return s
            End If
            ' getproductpricerefdx reads the same seven positions as getproductpricedx.
            If f = "getproductpricerefdx" Then
                Dim u As String = rp(1)
                Dim t As String = rp(2)
                Dim pd As String = rp(3)
                Dim roh As Integer = Val(rp(4))
                Dim hd As String = rp(5)
                Dim inc As Boolean
                If fnTrue(rp(6)) = True Then inc = True Else inc = False
                Dim mkp As String = Val(rp(7))
                If pd = "p" Then pd = "c:\pbsvb"
                s = GetProductPriceRefDX(u, t, pd, roh, hd, inc, mkp)
                threadResult = s
                Return s
            End If
            ' getproductpricealtdx inserts un at rp(2), so every later position moves one place
            ' on.
            If f = "getproductpricealtdx" Then
                Dim u As String = rp(1)
                Dim un As String = rp(2)
                Dim t As String = rp(3)
                Dim pd As String = rp(4)
                Dim roh As Integer = Val(rp(5))
                Dim hd As String = rp(6)
                Dim inc As Boolean
                If fnTrue(rp(7)) = True Then inc = True Else inc = False
                Dim mkp As String = Val(rp(8))
                If pd = "p" Then pd = "c:\pbsvb"
                s = GetProductPriceAltDX(u, un, t, pd, roh, hd, inc, mkp)
                threadResult = s
                Return s
            End If
            ' getproductsearchdx reads five positions and expands only a "p" folder.
            If f = "getproductsearchdx" Then
                Dim u As String = rp(1)
                Dim un As String = rp(2)
                Dim t As String = rp(3)
                Dim pd As String = rp(4)
                Dim roh As Integer = Val(rp(5))
                If pd = "p" Then pd = "c:\pbsvb"
                s = GetProductSearchDX(u, un, t, pd, roh)
                threadResult = s
                Return s
            End If
            If f = "getproductmultisearchdx" Then

                Dim acp As Boolean = False
                Dim nm As String = ""
                Dim aun As String = ""
                Dim actf As Boolean = False


                Dim v As String = rp(1)
                Dim sr As String = rp(2)

                ' uf, df and rewa are converted implicitly from text and do not go through fnTrue.
                ' Text that cannot be read as a Boolean throws into the Catch.
                Dim uf As Boolean = rp(3)
                Dim df As Boolean = rp(4)
                Dim rewa As Boolean = rp(5)
                Dim t As String = rp(6)
                Dim pd As String = rp(7)
                Dim roh As Integer = Val(rp(8))

                Dim prc As String = rp(9)
                Dim hdr As String = rp(10)
                Dim inc As Boolean
                If fnTrue(rp(11)) = True Then inc = True Else inc = False
                Dim mkp As String = Val(rp(12))
                ' nm and aun use av, but acp and actf use rp.Length. A fifteenth or sixteenth
                ' entry is therefore read as a flag even when av leaves it out.
                If av > 13 Then nm = rp(13)
                If av > 14 Then aun = rp(14)
                If rp.Length > 15 Then acp = fnTrue(rp(15))
                If rp.Length > 16 Then actf = fnTrue(rp(16))


                If pd = "p" Then pd = "c:\pbsvb"
                s = GetProductMultiSearchDX(v, sr, uf, df, rewa, t, pd, roh, prc, hdr, inc, mkp, nm, aun, acp, actf)
                threadResult = s
                Return s

            End If
            ' et and sae are optional and default to "" and False.
            If f = "getspecificproductdx" Then
                Dim u As String = rp(1)
                Dim t As String = rp(2)
                Dim pd As String = rp(3)
                Dim prc As String = rp(4)
                Dim hdr As String = rp(5)
                Dim inc As Boolean
                If fnTrue(rp(6)) = True Then inc = True Else inc = False
                Dim mkp As String = Val(rp(7))

                Dim et As String = ""
                If av > 8 Then et = rp(8)

                Dim sae As Boolean = False 'slash and equals
                If av > 9 Then sae = fnTrue(rp(9))

                If pd = "p" Then pd = "c:\pbsvb"
                s = GetSpecificProductDX(u, t, pd, prc, hdr, inc, mkp, et, sae)

                threadResult = s
                Return s
            End If
            ' et is optional. GetSpecificProductPriceDX always gets False as its last argument
            ' from this route.
            If f = "getspecificproductpricedx" Then
                Dim u As String = rp(1)
                Dim t As String = rp(2)
                Dim pd As String = rp(3)
                Dim prc As String = rp(4)
                Dim hdr As String = rp(5)
                Dim inc As Boolean
                If fnTrue(rp(6)) = True Then inc = True Else inc = False
                Dim mkp As String = Val(rp(7))
                If pd = "p" Then pd = "c:\pbsvb"
                Dim et As String = ""
                If av > 8 Then et = rp(8)
                s = GetSpecificProductPriceDX(u, t, pd, prc, hdr, inc, mkp, et, False)
                threadResult = s
                Return s
            End If
            'deleteOrderLinesDX(ByVal rs As String, ByVal pd As String) As String
            If f = "deleteorderlinesdx" Then
                Dim rs As String = rp(1)
                Dim pd As String = rp(2)
                s = deleteOrderLinesDX(rs, pd)
                threadResult = s
                Return s
            End If
            ' f4 is optional and defaults to False.
            If f = "getstktransproductdx" Then
                Dim rw As String = rp(1)
                Dim t As String = rp(2)
                Dim pd As String = rp(3)
                If pd = "p" Then pd = "c:\pbsvb"
                Dim f4 As Boolean = False
                If av > 4 Then f4 = fnTrue(rp(4)) 'include the serial area!
                s = GetStktransProductDX(rw, t, pd, f4)
                threadResult = s
                Return s
            End If
            ' getgipricesdx needs nine positions, with the table and folder last. mkp goes through
            ' fnVal here, not Val.
            If f = "getgipricesdx" Then
                Dim roh As String = rp(1)
                Dim mkp As Double = fnVal(rp(2))
                Dim fxd As String = rp(3)
                Dim inc As Boolean = fnTrue(rp(4))
                Dim svp As Boolean = fnTrue(rp(5))
                Dim spck As Boolean = fnTrue(rp(6))
                Dim hd As String = rp(7)
                Dim t As String = rp(8)
                Dim pd As String = rp(9)
                If pd = "p" Then pd = "c:\pbsvb"
                s = getGIPricesDX(roh, mkp, fxd, inc, svp, spck, hd, t, pd)
                threadResult = s
                Return s
            End If
            If f = "getgipricesdxlist" Then
                Dim s1 As String = rp(1)
                Dim t As String = rp(2)
                Dim pd As String = rp(3)
                If pd = "p" Then pd = "c:\pbsvb"
                s = getGIPricesDXList(s1, t, pd)
                threadResult = s
                Return s
            End If
            ' rp(1) to rp(14) are required. c is read whenever a sixteenth entry exists, by the
            ' rp.Length rule.
            If f = "getcalculatedpricesdx" Then
                Dim icl As String = rp(1)
                Dim iad As Double = fnVal(rp(2))
                Dim spr As String = rp(3)
                Dim inc As Boolean = fnTrue(rp(4))
                Dim svp As Boolean = fnTrue(rp(5))
                Dim spck As Boolean = fnTrue(rp(6))
                Dim spp As Double = fnVal(rp(7))
                Dim i7 As String = rp(8)
                Dim i5 As String = rp(9)
                Dim oad As String = rp(10)
                Dim han As String = rp(11)
                Dim hd As String = rp(12)
                Dim t As String = rp(13)
                Dim pd As String = rp(14)
                Dim c As String = ""
                If rp.Length > 15 Then c = rp(15)
                If pd = "p" Then pd = "c:\pbsvb"
                s = getCalculatedPricesDX(icl, iad, spr, inc, svp, spck, spp, _
                                        i7, i5, oad, han, hd, t, pd, c)
                threadResult = s
                Return s
            End If
            ' getcatproductpricedx needs eleven positions. Five lookup values come first.
            If f = "getcatproductpricedx" Then
                Dim i1 As String = rp(1)
                Dim i2 As String = rp(2)
                Dim i3 As String = rp(3)
                Dim i4 As String = rp(4)
                Dim i5 As String = rp(5)
                Dim t As String = rp(6)
                Dim pd As String = rp(7)
                Dim roh As Integer = Val(rp(8))
                Dim hd As String = rp(9)
                Dim inc As Boolean
                If fnTrue(rp(10)) = True Then inc = True Else inc = False
                Dim mkp As String = Val(rp(11))
                If pd = "p" Then pd = "c:\pbsvb"
                s = GetCatProductPriceDX(i1, i2, i3, i4, i5, t, pd, roh, hd, inc, mkp)
                threadResult = s
                Return s
            End If
            ' getproductstatus and getproductrefstatus read the same five positions.
            If f = "getproductstatus" Then
                Dim u As String = rp(1)
                Dim t As String = rp(2)
                Dim hd As String = rp(3)
                Dim pd As String = rp(4)
                Dim inc As Boolean
                If fnTrue(rp(5)) = True Then inc = True Else inc = False
                If pd = "p" Then pd = "c:\pbsvb"
                s = GetProductStatus(u, t, hd, pd, inc)
                threadResult = s
                Return s
            End If
            If f = "getproductrefstatus" Then 'GetProductRefStatus(ByVal u As String, ByVal t As String, ByVal hd As String, ByVal pd As String, Optional ByVal inc As Boolean = False) As String
                Dim u As String = rp(1)
                Dim t As String = rp(2)
                Dim hd As String = rp(3)
                Dim pd As String = rp(4)
                Dim inc As Boolean
                If fnTrue(rp(5)) = True Then inc = True Else inc = False
                If pd = "p" Then pd = "c:\pbsvb"
                s = GetProductRefStatus(u, t, hd, pd, inc)
                threadResult = s
                Return s
            End If
            ' rn, comps, vrf and sa are optional and default to "", "", False and "". Each one
            ' needs the ones before it.
            If f = "getproductdetailsdx" Then
                Dim u As String = rp(1)
                Dim t As String = rp(2)
                Dim hd As String = rp(3)
                Dim mkp As String = rp(4)
                Dim pd As String = rp(5)
                Dim inc As Boolean
                If fnTrue(rp(6)) = True Then inc = True Else inc = False
                If pd = "p" Then pd = "c:\pbsvb"
                Dim rn As String = ""
                If av > 7 Then rn = rp(7)
                Dim comps As String = ""
                If av > 8 Then comps = rp(8)
                Dim vrf As Boolean = False
                If av > 9 Then vrf = fnTrue(rp(9))
                Dim sa As String = ""
                If av > 10 Then sa = rp(10)
                s = GetProductDetailsDX(u, t, hd, mkp, pd, inc, rn, comps, vrf, sa)  'this adds in the ! settings

                threadResult = s
                Return s
            End If
            ' getcataloglistdx and getpdflistdx take only the folder.
            If f = "getcataloglistdx" Then
                Dim pd As String = rp(1)
                If pd = "p" Then pd = "c:\pbsvb"
                s = GetCatalogListDX(pd)
                threadResult = s
                Return s
            End If
            'getPDFListDX
            If f = "getpdflistdx" Then
                Dim pd As String = rp(1)
                If pd = "p" Then pd = "c:\pbsvb"
                s = GetPDFListDX(pd)
                threadResult = s
                Return s
            End If
            ' fns defaults to True and nnr to False. Both are optional flags.
            If f = "getfilelistdx" Then
                Dim pd As String = rp(1)
                Dim fln As String = rp(2)
                If pd = "p" Then pd = "c:\pbsvb"
                Dim fns As Boolean = True
                Dim nnr As Boolean = False
                If av > 3 Then fns = fnTrue(rp(3))
                If av > 4 Then nnr = fnTrue(rp(4))
                s = GetFileListDX(pd, fln, fns, nnr)
                threadResult = s
                Return s
            End If
            ' GetFileCount receives only the folder and t.
            If f = "getfilecount" Then
                Dim pd As String = rp(1)
                Dim t As String = rp(2)
                If pd = "p" Then pd = "c:\pbsvb"
                Dim fns As Boolean = True
                s = GetFileCount(pd, t)
                threadResult = s
                Return s
            End If
            ' The getoscar request names map to the getRenneza methods. This one needs six
            ' positions and has an optional un.
            If f = "getoscarvehiclesdx" Then
                Dim cln As String = rp(1)
                Dim cmk As String = rp(2)
                Dim cmd As String = rp(3)
                Dim man As String = rp(4)
                Dim sca As String = rp(5)
                Dim dbn As String = rp(6)
                Dim un As String = ""
                If av > 7 Then un = rp(7)
                s = getRennezaVehiclesDX(cln, cmk, cmd, man, sca, dbn, un)
                threadResult = s
                Return s
            End If
            ' getoscargroupsdx and getoscarvehiclegroupsdx take only a database name.
            If f = "getoscargroupsdx" Then
                Dim dbn As String = rp(1)
                s = getRennezaGroupsDX(dbn)
                threadResult = s
                Return s
            End If

            If f = "getoscargroupsubcatdx" Then
                Dim cln As String = rp(1)
                Dim dbn As String = rp(2)
                s = getRennezaGroupSubCatDX(cln, dbn)
                threadResult = s
                Return s
            End If

            ' getoscarpicdimdx and getoscarvindx each pass one value through.
            If f = "getoscarpicdimdx" Then
                Dim oscv As String = rp(1)
                s = getRennezaPicDimDX(oscv)
                threadResult = s
                Return s
            End If
            If f = "getoscarvindx" Then
                Dim oscv As String = rp(1)
                s = getRennezaVINDX(oscv)
                threadResult = s
                Return s
            End If
            ' getoscarregodx needs three positions.
            If f = "getoscarregodx" Then
                Dim chdn As String = rp(1)
                Dim cmk As String = rp(2)
                Dim rego As String = rp(3)
                s = getRennezaRegoDX(chdn, cmk, rego)
                threadResult = s
                Return s
            End If
            If f = "getoscarvehiclegroupsdx" Then
                Dim dbn As String = rp(1)
                s = getRennezaVehicleGroupsDX(dbn)
                threadResult = s
                Return s
            End If
            ' rp(1) to rp(8) are required, and rp(9) to rp(15) are optional in order. Their
            ' defaults are "", "", False, "", 0, False and False.
            If f = "getoscarvehiclepartsdx" Then
                Dim dbn As String = rp(1)
                Dim rn As String = rp(2)
                Dim spn As String = rp(3)
                Dim pd As String = rp(4)
                Dim mc As String = rp(5)
                Dim incl As Boolean
                If fnTrue(rp(6)) = True Then incl = True Else incl = False
                Dim ckg As String = rp(7)
                Dim sc As String = rp(8)
                Dim svh As String
                If av > 9 Then svh = rp(9) Else svh = ""
                Dim gxt As String = ""
                If av > 10 Then gxt = rp(10)
                Dim grpd As Boolean = False
                ' grpd is converted implicitly from text, not through fnTrue.
                If av > 11 Then grpd = rp(11)
                Dim hire As String = ""
                If av > 12 Then hire = rp(12)
                Dim dCxG As Integer = 0
                If av > 13 Then dCxG = Val(rp(13))
                Dim showmpg As Boolean = False
                If av > 14 Then showmpg = fnTrue(rp(14))
                Dim extra As Boolean = False
                If av > 15 Then extra = fnTrue(rp(15))
                s = getRennezaVehiclePartsDX(dbn, rn, spn, pd, mc, incl, ckg, sc, svh, gxt, grpd, hire, dCxG, showmpg, extra)
                threadResult = s
                Return s
            End If
            ' pda takes fnTrue's result, narrowed to Integer, whenever an eighth entry exists.
            ' GetProductPADX always gets False as its seventh argument.
            If f = "getproductpadx" Then
                Dim u As String = rp(1)
                Dim t As String = rp(2)
                Dim hd As String = rp(3)
                Dim mkp As String = rp(4)
                Dim pd As String = rp(5)
                Dim inc As Boolean
                If fnTrue(rp(6)) = True Then inc = True Else inc = False
                Dim pda As Integer = 0
                If rp.Length > 7 Then pda = fnTrue(rp(7))
                If pd = "p" Then pd = "c:\pbsvb"
                s = GetProductPADX(u, t, hd, mkp, pd, inc, False, pda)
                threadResult = s
                Return s
            End If
            ' t is optional. The last argument is always 0.
            If f = "getrefproductpadx" Then
                Dim u As String = rp(1)
                Dim pd As String = rp(2)
                Dim fn As String = rp(3)
                If pd = "p" Then pd = "c:\pbsvb"
                Dim t As String = ""
                If av > 4 Then t = rp(4)
                s = GetRefProductPADX(u, pd, fn, t, 0)
                threadResult = s
                Return s
            End If
            ' reo is optional and defaults to False, and copyfiles below follows the same pattern
            ' with reoa.
            If f = "copyfile" Then
                Dim pd As String = rp(1)
                Dim fln As String = rp(2)
                Dim flnew As String = rp(3)
                Dim rb As Boolean = fnTrue(rp(4))
                Dim reo As Boolean = False
                If av > 5 Then reo = fnTrue(rp(5))
                s = copyFile(pd, fln, flnew, rb, reo)
                threadResult = s
                Return s
            End If
            If f = "copyfiles" Then
                Dim dc As String = rp(1)
                Dim sc As String = rp(2)
                Dim fn As String = rp(3)
                Dim rb As Boolean = fnTrue(rp(4))
                Dim reoa As Boolean = False
                If av > 5 Then reoa = fnTrue(rp(5))
                s = copyFiles(dc, sc, fn, rb, reoa)
                threadResult = s
                Return s
            End If
            'copyFileswithFallback
            If f = "copyfileswithfallback" Then
                Dim pf As String = rp(1)
                s = copyFileswithFallback(pf)
                threadResult = s
                Return s
            End If
            ' detectv9process and closev9process read no arguments.
            If f = "detectv9process" Then
                s = detectV9Process()
                threadResult = s
                Return s
            End If
            If f = "closev9process" Then
                s = closeV9Process()
                threadResult = s
                Return s
            End If
            'setPBSPasswords
            If f = "setpbspasswords" Then
                Dim pd As String = rp(1)
                Dim mp As String = rp(2)
                Dim rp1 As String = rp(3)
                s = setPBSPasswords(pd, mp, rp1)
                threadResult = s
                Return s
            End If
            'generateOrdersAvailable
            If f = "generateordersavailable" Then
                Dim x As String = rp(1)
                Dim pd As String = rp(2)
                s = GenerateOrdersAvailable(x, pd)
                threadResult = s
                Return s
            End If
            'GenerateCOFromBO
            If f = "generatecofrombo" Then
                Dim ln As String = rp(1)
                Dim pd As String = rp(2)
                Dim desc As String = rp(3)
                Dim ti As String = rp(4)
                Dim gc As String = rp(5)
                Dim ro As Boolean = fnTrue(rp(6))
                s = GenerateCOFromBO(ln, pd, desc, ti, gc, ro)
                threadResult = s
                Return s

            End If
            ' Each statistics request creates a new GenerateStatistics instance, so no state
            ' carries over between requests. The layout is folder, flag, ind, date1 and a day
            ' count through fnVal, then an optional period.
            If f = "generatecustomerbalances" Then
                Dim pd As String = rp(1)
                Dim sk4 As Boolean = fnTrue(rp(2))
                Dim ind As String = rp(3)
                Dim date1 As String = rp(4)
                Dim ndy As Integer = fnVal(rp(5))
                Dim per As String = ""
                If av > 6 Then per = rp(6)
                Dim gs As New GenerateStatistics
                s = gs.GenerateCustomerBalances(pd, sk4, ind, date1, ndy, per)
                threadResult = s
                Return s
            End If
            ' shse and imp are extra optional flags after per, and they default to False.
            If f = "generatecustomerstatistics" Then
                Dim pd As String = rp(1)
                Dim incn As Boolean = fnTrue(rp(2))
                Dim ind As String = rp(3)
                Dim date1 As String = rp(4)
                Dim ndy As Integer = fnVal(rp(5))
                Dim per As String = ""
                If av > 6 Then per = rp(6)
                Dim shse As Boolean = False
                If av > 7 Then shse = fnTrue(rp(7))
                Dim imp As Boolean = False
                If av > 8 Then imp = fnTrue(rp(8))
                Dim gs As New GenerateStatistics
                s = gs.GenerateCustomerStatistics(pd, incn, ind, date1, ndy, _
                                               per, shse, imp)
                threadResult = s
                Return s
            End If

            ' generatesupplierbalances reads the same layout as generatecustomerbalances.
            If f = "generatesupplierbalances" Then
                Dim pd As String = rp(1)
                Dim sk4 As Boolean = fnTrue(rp(2))
                Dim ind As String = rp(3)
                Dim date1 As String = rp(4)
                Dim ndy As Integer = fnVal(rp(5))
                Dim per As String = ""
                If av > 6 Then per = rp(6)
                Dim gs As New GenerateStatistics
                s = gs.GenerateSupplierBalances(pd, sk4, ind, date1, ndy, per)
                threadResult = s
                Return s
            End If
            If f = "generatesupplierstatistics" Then
                Dim pd As String = rp(1)
                Dim incn As Boolean = fnTrue(rp(2))
                Dim ind As String = rp(3)
                Dim date1 As String = rp(4)
                Dim ndy As Integer = fnVal(rp(5))
                Dim per As String = ""
                If av > 6 Then per = rp(6)
                Dim shse As Boolean = False
                If av > 7 Then shse = fnTrue(rp(7))
                Dim gs As New GenerateStatistics
                s = gs.GenerateSupplierStatistics(pd, incn, ind, date1, ndy, per, shse)
                threadResult = s
                Return s
            End If
            ' dsg and gca are optional flags after per.
            If f = "generateproductstatistics" Then
                Dim pd As String = rp(1)
                Dim sk4 As Boolean = fnTrue(rp(2)) 'experiment
                Dim ind As String = rp(3)
                Dim date1 As String = rp(4)
                Dim ndy As Integer = fnVal(rp(5))
                Dim per As String = ""
                If av > 6 Then per = rp(6)
                Dim dsg As Boolean = False
                If av > 7 Then dsg = fnTrue(rp(7))
                Dim gca As Boolean = False
                If av > 8 Then gca = fnTrue(rp(8)) 'adds the costing from the glitem record
                Dim gs As New GenerateStatistics
                s = gs.GenerateProductStatistics(pd, sk4, ind, date1, ndy, per, dsg, gca)
                threadResult = s
                Return s
            End If
            'renneza
            If f = "generateprodstat24" Then
                Dim pd As String = rp(1)
                Dim sk4 As Boolean = fnTrue(rp(2)) 'experiment
                Dim ind As String = rp(3)
                Dim date1 As String = rp(4)
                Dim ndy As Integer = fnVal(rp(5))
                Dim per As String = ""
                If av > 6 Then per = rp(6)
                Dim gs As New GenerateStatistics
                s = gs.GenerateProdStat24(pd, sk4, ind, date1, ndy, per)
                threadResult = s
                Return s
            End If
            If f = "generatecsgnstat24" Then 'generateCsgnStat24(ByVal pd As String, ByVal dteCalc As Boolean, ByVal datfrom As String, ByVal datthru As String, _
            '           ByVal dyn As Integer, ByVal per As String) As String

                Dim pd As String = rp(1)
                Dim sk4 As Boolean = fnTrue(rp(2)) 'experiment
                Dim ind As String = rp(3)
                Dim date1 As String = rp(4)
                Dim ndy As Integer = fnVal(rp(5))
                Dim per As String = ""
                If av > 6 Then per = rp(6)
                Dim gs As New GenerateStatistics
                s = gs.GenerateCsgnStat24(pd, sk4, ind, date1, ndy, per)
                threadResult = s
                Return s
            End If
            'generateCustomerEOM(ByVal pd As String, ByVal skz As Boolean, ByVal lfd As String, ByVal ltd As String, _
            '           ByVal dy As Integer, Optional ByVal per As String = "") As String
            If f = "generatecustomereom" Then
                Dim pd As String = rp(1)
                Dim skz As Boolean = fnTrue(rp(2))
                Dim lfd As String = rp(3)
                Dim ltd As String = rp(4)
                Dim dy As Integer = fnVal(rp(5))
                Dim per As String = ""
                If av > 6 Then per = rp(6)
                Dim gs As New GenerateStatistics
                s = gs.GenerateCustomerEOM(pd, skz, lfd, ltd, dy, per)
                threadResult = s
                Return s
            End If
            If f = "generatesuppliereom" Then
                Dim pd As String = rp(1)
                Dim skz As Boolean = fnTrue(rp(2))
                Dim lfd As String = rp(3)
                Dim ltd As String = rp(4)
                Dim dy As Integer = fnVal(rp(5))
                Dim per As String = ""
                If av > 6 Then per = rp(6)
                Dim gs As New GenerateStatistics
                s = gs.GenerateSupplierEOM(pd, skz, lfd, ltd, dy, per)
                threadResult = s
                Return s
            End If
            'generateSupplierEOMSQL(ByVal pd As String, ByVal skz As Boolean, ByVal lfd As String, ByVal ltd As String, _
            '            ByVal dy As Integer, Optional ByVal per As String = "") As String
            If f = "generatesuppliereomsql" Then
                Dim pd As String = rp(1)
                Dim skz As Boolean = fnTrue(rp(2))
                Dim lfd As String = rp(3)
                Dim ltd As String = rp(4)
                Dim dy As Integer = fnVal(rp(5))
                Dim per As String = ""
                If av > 6 Then per = rp(6)

                Dim gs As New GenerateStatistics
                s = gs.GenerateSupplierEOMSQL(pd, skz, lfd, ltd, dy, per)
                threadResult = s
                Return s
            End If
            ' generateproducteom and its SQL variant read the same positions.
            If f = "generateproducteom" Then
                Dim pd As String = rp(1)
                Dim skz As Boolean = fnTrue(rp(2))
                Dim lfd As String = rp(3)
                Dim ltd As String = rp(4)
                Dim dy As Integer = fnVal(rp(5))
                Dim per As String = ""
                If av > 6 Then per = rp(6)
                Dim gs As New GenerateStatistics
                s = gs.GenerateProductEOM(pd, skz, lfd, ltd, dy, per)
                threadResult = s
                Return s
            End If
            If f = "generateproducteomsql" Then
                Dim pd As String = rp(1)
                Dim skz As Boolean = fnTrue(rp(2))
                Dim lfd As String = rp(3)
                Dim ltd As String = rp(4)
                Dim dy As Integer = fnVal(rp(5))
                Dim per As String = ""
                If av > 6 Then per = rp(6)
                Dim gs As New GenerateStatistics
                s = gs.GenerateProductEOMSQL(pd, skz, lfd, ltd, dy, per)
                threadResult = s
                Return s
            End If
            ' generateprodcsgneom and generateprodcsgneomsql also follow the EOM layout.
            If f = "generateprodcsgneom" Then
                Dim pd As String = rp(1)
                Dim skz As Boolean = fnTrue(rp(2))
                Dim lfd As String = rp(3)
                Dim ltd As String = rp(4)
                Dim dy As Integer = fnVal(rp(5))
                Dim per As String = ""
                If av > 6 Then per = rp(6)
                Dim gs As New GenerateStatistics
                s = gs.GenerateProdCsgnEOM(pd, skz, lfd, ltd, dy, per)
                threadResult = s
                Return s
            End If
            If f = "generateprodcsgneomsql" Then
                Dim pd As String = rp(1)
                Dim skz As Boolean = fnTrue(rp(2))
                Dim lfd As String = rp(3)
                Dim ltd As String = rp(4)
                Dim dy As Integer = fnVal(rp(5))
                Dim per As String = ""
                If av > 6 Then per = rp(6)
                Dim gs As New GenerateStatistics
                s = gs.GenerateProdCsgnEOMSQL(pd, skz, lfd, ltd, dy, per)
                threadResult = s
                Return s
            End If

            ' dsg is optional. The last argument of GenerateProductAreaStatistics is always False
            ' here.
            If f = "generateproductareastatistics" Then
                Dim pd As String = rp(1)
                Dim sk4 As Boolean = fnTrue(rp(2)) 'experiment
                Dim ind As String = rp(3)
                Dim date1 As String = rp(4)
                Dim ndy As Integer = fnVal(rp(5))
                Dim per As String = ""
                If av > 6 Then per = rp(6)
                Dim dsg As Boolean = False
                If av > 7 Then dsg = fnTrue(rp(7))
                Dim gs As New GenerateStatistics
                s = gs.GenerateProductAreaStatistics(pd, sk4, ind, date1, ndy, per, dsg, False)
                threadResult = s
                Return s
            End If
            If f = "generateproductareaqty" Then
                Dim pd As String = rp(1)
                Dim sk4 As Boolean = fnTrue(rp(2)) 'experiment
                Dim ind As String = rp(3)
                Dim date1 As String = rp(4)
                Dim ndy As Integer = fnVal(rp(5))
                Dim per As String = ""
                If av > 6 Then per = rp(6)
                Dim gs As New GenerateStatistics
                s = gs.GenerateProductAreaQty(pd, sk4, ind, date1, ndy, per)
                threadResult = s
                Return s
            End If

            ' generateproductorders and generateproductareaorders use the six-position statistics
            ' layout.
            If f = "generateproductorders" Then
                Dim pd As String = rp(1)
                Dim sk4 As Boolean = fnTrue(rp(2)) 'experiment
                Dim ind As String = rp(3)
                Dim date1 As String = rp(4)
                Dim ndy As Integer = fnVal(rp(5))
                Dim per As String = ""
                If av > 6 Then per = rp(6)
                Dim gs As New GenerateStatistics
                s = gs.GenerateProductOrders(pd, sk4, ind, date1, ndy, per)
                threadResult = s
                Return s
            End If
            If f = "generateproductareaorders" Then
                Dim pd As String = rp(1)
                Dim sk4 As Boolean = fnTrue(rp(2)) 'experiment
                Dim ind As String = rp(3)
                Dim date1 As String = rp(4)
                Dim ndy As Integer = fnVal(rp(5))
                Dim per As String = ""
                If av > 6 Then per = rp(6)
                Dim gs As New GenerateStatistics
                s = gs.GenerateProductAreaOrders(pd, sk4, ind, date1, ndy, per)
                threadResult = s
                Return s
            End If
            ' This request calls generateBranchTransfers on a new GenerateStatistics instance,
            ' with only the folder.
            If f = "generatebranchtransfers" Then 'generateBranchTransfers(ByVal pd As String) As String
                Dim pd As String = rp(1)
                Dim gs As New GenerateStatistics
                s = gs.generateBranchTransfers(pd)
                threadResult = s
                Return s
            End If
            ' generateeomsummary and setnewperiod take only the folder.
            If f = "generateeomsummary" Then
                Dim pd As String = rp(1)
                s = generateEOMSummary(pd)
                threadResult = s
                Return s
            End If
            If f = "setnewperiod" Then
                Dim pd As String = rp(1)
                s = setNewPeriod(pd)
                threadResult = s
                Return s
            End If
            ' spc is optional and defaults to "". The flag at rp(4) is required.
            If f = "initialisestocktake" Then
                Dim pd As String = rp(1)
                Dim cn As String = rp(2)
                Dim ud As String = rp(3)
                Dim rd As Boolean = fnTrue(rp(4))
                Dim spc As String = ""
                If av > 5 Then spc = rp(5)
                s = initialiseStocktake(pd, cn, ud, rd, spc)
                threadResult = s
                Return s
            End If
            If f = "initialiseproductlocations" Then
                Dim pd As String = rp(1)
                Dim rp8 As String = rp(2)
                s = initialiseProductLocations(pd, rp8)

                threadResult = s
                Return s
            End If
            ' mon goes through fnVal, and rp(3) is trimmed. generateproductshipdates below reads
            ' the same three positions.
            If f = "initialiseprodcsgn" Then
                Dim pd As String = rp(1)
                Dim mon As Integer = fnVal(rp(2))
                Dim rp1 As String = Trim(rp(3))
                s = initialiseProdCsgn(pd, mon, rp1)

                threadResult = s
                Return s
            End If
            If f = "generateproductshipdates" Then
                Dim pd As String = rp(1)
                Dim mon As Integer = fnVal(rp(2))
                Dim rp1 As String = Trim(rp(3))
                s = GenerateProductShipDates(pd, mon, rp1)
                threadResult = s
                Return s
            End If
            ' uf is optional and defaults to "".
            If f = "getmobileuserpdx" Then
                Dim t As String = rp(1)
                Dim uid As String = rp(2)
                Dim pd As String = rp(3)
                Dim uf As String = ""
                If av > 4 Then uf = rp(4)
                s = getMobileUserPDX(t, uid, pd, uf)
                threadResult = s
                Return s
            End If

            If f = "updateintercompanyti" Then
            End If
            If f = "updateintercompanyie" Then
            End If
            If f = "getversion" Then 'omits
                s = POLVersion
                threadResult = s
                Return s
            End If
            ' An empty request name returns the version banner without a ! prefix, so a caller can
            ' tell it apart from the failure replies.
            If f = "" Then
                s = "PeachOnlineServer: " & POLVersion
                threadResult = s
                Return s
            End If
            ' Any name that reaches this line matches no branch. The reply starts with ! and
            ' carries the version and the lower-cased name, and it is stored before being
            ' returned.
            threadResult = "!PeachOnlineServer:( Version " & POLVersion & ") - Function not found: " & f
            Return threadResult
        Catch ex As Exception
            ' Errors from any branch are logged with the class and method name before the reply is
            ' built.
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' av is 0 only when rp is empty, and then rp(0) itself caused the error. Otherwise the
            ' original-case request name leads the message. The text after the ! is cut to 250
            ' characters, so a 300-character name-and-message becomes a 251-character reply.
            If av > 0 Then
                threadResult = "!" & Mid(rp(0) & ":" & ex.Message, 1, 250)
            Else
                threadResult = "!" & Mid(ex.Message, 1, 250)
            End If
        End Try

        ' Only the Catch path reaches this line, because every other path returns earlier.
        Return threadResult

    End Function


End Class
