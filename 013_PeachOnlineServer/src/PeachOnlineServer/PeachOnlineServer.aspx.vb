' Implements an ASP.NET page that takes a form-encoded request body, picks a function name and its
' arguments out of it, checks a session key for most functions, and writes the result back as
' plain text or raw bytes. A body starting with "#@!" is passed through encData first, and the
' reply is passed through it again before writing. Most functions run on a separate STA thread
' through callPeachDataServer, which stores its result in the shared threadResult field. Page_Load
' then reads that field after Join. Results can be served from the ASP.NET cache, and each call's
' timing is appended to a log. A request with no body gets a version and database status line
' instead.
Imports System.IO
Imports System.Threading
Imports System.Globalization
Imports System.Web

Namespace PeachOnlineServer
Partial Public Class PeachOnlineServer
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set by the cache helpers when they fail; the clearserverdatacache branch returns it to the
    ''' client.
    ''' </summary>
    Dim errorMessage As String = ""
    Dim Reference As Long
    Dim RefCustomer As String = ""
    Dim CustomerDisc As String = ""
    Dim CustomerPLvl As String = ""
    Dim CustomerLineDisc As String = ""
    Dim QtyPriceLevels As String = ""
    Dim QtyPriceList As ArrayList = New ArrayList
    Dim QtyPriceStatus As String = ""
    Dim recBatchNumber As Double
    Dim CRefPrice As Double
    Dim basePrice As Double = 0
    Dim CustomerEmail As String = ""
    ''' <summary>
    ''' Used only to mask the "PWD=" text in error results before they are sent to the client.
    ''' </summary>
    Dim dbPwd As String = "DB_PASSWORD_PLACEHOLDER"
    Dim dbOpen As Boolean = False
    Dim SQLServer As Boolean = False
    Dim tID As String = ""
    ''' <summary>
    ''' Written by callPeachDataServer on the worker thread and read by Page_Load after Join.
    ''' Page_Load declares a local of the same name, so it must read this field as Me.threadResult.
    ''' </summary>
    Dim threadResult As String = ""
    Dim dtThreadResult As DataTable
    Dim doubleThreadResult As Double
    Dim pgdomain As String = "peachonline"
    Dim strCon As String
    Dim rennezaUser As Integer = 0
    Dim rennezaPwd As String = ""
    Dim rennezaAccount As String = ""
    Dim rennezaRefIP = ""
    Dim rennezaRefLocation = ""
    Dim rennezaRefDB = ""
    Dim retryPost As Boolean = False
    ''' <summary>
    ''' Reported on the status line returned when the request has no body.
    ''' </summary>
    Public POLVersion = "*20210609"
    ''' <summary>
    ''' First 15 characters of the client address. It is passed to the data backend and written to
    ''' the performance log.
    ''' </summary>
    Dim userIP As String = ""
    ''' <summary>
    ''' Set when the request arrived with the "#@!" prefix, so that the reply goes through encData
    ''' before it is written.
    ''' </summary>
    Dim encryptData = False

    ''' <summary>
    ''' Handles every request. It decodes the body, splits it into the function name and arguments,
    ''' validates the key, dispatches, caches, logs and writes the reply. Any exception becomes a
    ''' reply of "!" followed by the message.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Response.ContentType = "text/xml"

        Dim keyErrorMessage As String = ""

        Dim stopwatch As New System.Diagnostics.Stopwatch()

        ' Allows long-running data functions up to 600 seconds.
        Server.ScriptTimeout = 600

        Dim frm = Request.Params

        Try
            Dim rp(12) As String
            Dim strPrevContents As String = ""
            Dim updateKey As Boolean = False

            If Request.Params.Count > 0 Then
                ' userIP is only filled when the request carries parameters; otherwise it stays
                ' empty.
                userIP = Mid(Context.Request.UserHostAddress, 1, 15)

                If Request.InputStream.Length > 0 Then
                    Dim reader As StreamReader = New StreamReader(Request.InputStream)
                    Dim content As String = reader.ReadToEnd()

                    ' Literal plus signs are escaped before UrlDecode so they survive as "+"
                    ' instead of being turned into spaces.
                    content = content.Replace("+", "%2B")
                    strPrevContents = System.Web.HttpUtility.UrlDecode(content)

                Else
                    ' With no body, a fixed sample request is used only while a debugger is
                    ' attached; otherwise the body stays empty and the status branch below runs.
                    strPrevContents = "f=getgipricesdxlist&dx=part~_cost~_markupCode~_useMarkup~_useMatrix~_useMaintMgn~_suppcode~|BJ55~_13.99~_150~_false~_false~_true~_0001~|Z9~_5~_~_false~_false~_true~_0001~|S005~_1.5067~_~_false~_false~_true~_0001&area=&lcn=C:\PBSVB"

                    If Not System.Diagnostics.Debugger.IsAttached Then
                        strPrevContents = ""
                    End If
                End If

            End If

            ' String comparison that is true for any non-empty body.
            If strPrevContents > "" Then

                If Mid(strPrevContents, 1, 3) = "#@!" Then
                    strPrevContents = encData(strPrevContents, True)
                    encryptData = True
                End If

                ' After decoding, control characters 29 and 30 are mapped to ";" and "%", letting
                ' callers send those characters without them being altered in transport.
                strPrevContents = strPrevContents.Replace(Chr(29), ";").Replace(Chr(30), "%")

                Dim strSession As String = ""

                Dim pv() As String = strPrevContents.Split("&")
                ' The session key, when sent, comes after "&key=". Example: for "f=x&key=ABC",
                ' InStr gives 4, strSession is Mid(s, 9, 7) = "ABC" and strContents is "f=x".
                Dim passedKey = InStr(strPrevContents, "&key=")
                Dim strContents As String

                If passedKey > 0 Then
                    strSession = Mid(strPrevContents, passedKey + 5, Len(strPrevContents) - passedKey)
                    strContents = Mid(strPrevContents, 1, passedKey - 1)
                Else
                    strContents = strPrevContents
                End If

                ' spv gets one slot per "&"-separated part of the content before the key. The loop
                ' then replaces each slot with the text after the first "=" of the matching part
                ' of pv. Example: "f=getcdx&t=users" gives {"getcdx", "users"}. A part with no "="
                ' is kept whole, because findStart is 0.
                Dim spv() As String = strContents.Split("&")

                For x As Integer = 0 To spv.Length - 1
                    Dim findStart As Integer = InStr(pv(x), "=")
                    spv(x) = Mid(pv(x), findStart + 1, Len(pv(x)) - findStart)
                Next

                Dim bServerRead As Boolean = False
                Dim bServerWrite As Boolean = False
                Dim strCacheKey As String = ""
                ' Appended to the elapsed time in the log; " #" marks a reply served from the
                ' cache.
                Dim strMarker As String = "  "   ' # = from memory
                Dim threadResult As String = ""

                ' A function name such as "_getcdx" turns on caching unless NoDataCache.pbs
                ' exists. The underscore is stripped before dispatch, and the cache key is the
                ' entire decoded body, key included.
                If Mid(spv(0), 1, 1) = "_" And Len(spv(0)) > 3 Then   'strCache is used if there is a underscore as the first character of the fn
                    If Not System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "NoDataCache.pbs") Then

                        bServerWrite = True
                        spv(0) = Mid(spv(0), 2, Len(spv(0)) - 1)

                        strCacheKey = strPrevContents

                        If Not IsNothing(Cache(strCacheKey)) Then
                            threadResult = Cache(strCacheKey) & ""
                            bServerRead = True
                            strMarker = " #"
                        End If
                    End If
                End If

                ' Without key.pbs in the application folder, the key check is skipped for every
                ' function.
                If Not System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "key.pbs") Then
                    updateKey = True
                End If

                ' Lowercased, so function names dispatch case-insensitively.
                Dim strFn As String = LCase(spv(0))

                ' Sign-in, version and user-lookup functions are called before a key exists, so
                ' they skip the key check.
                If strFn = "getversion" Or strFn = "getrdlfilelist" Or
                                strFn = "verifyuser" Or strFn = "verifyusersql" Or strFn = "verifyv12user" Or
                                strFn = "getv12user" Or strFn = "getpoluser" Or strFn = "verifypoluser" Or strFn = "getusercdx" Or strFn = "getservertoken" _
                                Or strFn = "getmobileusercdx" Or strFn = "getmobileuserpdx" Or strFn = "clearserverdatacache" Then
                    updateKey = True
                End If

                If strFn = "getsqlserverdatapath" Or strFn = "getsqlserverdbname" Or strFn = "getsqlserveractive" Or strFn = "backupsqlserverdb" Or
                                    strFn = "restoresqlserverdb" Then
                    updateKey = True
                End If

                ' getcdx skips the key check only when its third argument names pbsusers.mdb.
                If strFn = "getcdx" Then
                    If spv.Length > 3 Then
                        If LCase(spv(3)) = "pbsusers.mdb" Then
                            updateKey = True
                        End If
                    End If
                End If

                ' The expected key is createKey over the content before "&key=" followed by a
                ' fresh token from getToken. A token starting with "!" is an error and is thrown.
                ' If the sent key has "O" as its ninth character, only the first 8 characters of
                ' each side are compared. A request with no key, or whose body starts with
                ' "&key=", is rejected.
                If Not updateKey Then
                    Dim strKey = getToken() ' Create a new key from the server everytime there is a post except for the verifyuser function as the first time a request is post it will have no key
                    If Mid(strKey, 1, 1) = "!" Then Throw New System.Exception(strKey)
                    Dim strPrecKey As String = ""

                    If passedKey > 1 Then
                        strPrecKey = createKey(strContents) & strKey 'This the expiring key from memory(or what the key would have been)
                        If Mid(strSession, 9, 1) = "O" Then
                            strSession = Mid(strSession, 1, 8)
                            strPrecKey = Mid(strPrecKey, 1, 8)
                        End If
                        If strSession <> strPrecKey Then
                            keyErrorMessage = "KVE:" & "Key=" & strSession & ":" & "CalcKey=" & strPrecKey & "Function:" & spv(0) & " rp=" & strContents & " strContents=" & strPrevContents
                            Throw New System.Exception("KVE:Session has expired or key is invalid. Sign in to verify...")
                        End If
                    Else
                        keyErrorMessage = "KVE:" & "Key=" & strSession & ":" & "CalcKey=" & strPrecKey & "Function:" & spv(0) & " strContents=" & strPrevContents
                        Throw New System.Exception("KVE:Session Key not valid. Sign in to verify...")
                    End If
                End If

                ' getbinarydata and zipcopy write raw bytes directly. They bypass caching, timing
                ' and the performance log.
                If strFn = "getbinarydata" Then

                    Response.ContentType = "octet-stream"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Cache.SetCacheability(HttpCacheability.NoCache)

                    Dim folderpath As String = spv(1)
                    Dim filename As String = spv(2)
                    ' Val reads the leading number, so non-numeric text gives 0.
                    Dim version As Double = Val(spv(3))
                    Dim blocknumber As Double = Val(spv(4))
                    Dim Unzip As Boolean = False
                    ' The unzip flag is optional and defaults to False when the sixth argument is
                    ' absent.
                    If spv.Length > 5 Then
                        Unzip = fnTrue(spv(5))
                    End If

                    Dim binaryvalue() As Byte = getbinarydata(folderpath, filename, version, blocknumber, Unzip)

                    Response.OutputStream.Write(binaryvalue, 0, binaryvalue.Length)
                ElseIf strFn = "zipcopy" Then
                    Response.ContentType = "octet-stream"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Cache.SetCacheability(HttpCacheability.NoCache)

                    Dim fp As String = spv(1)
                    Dim fn As String = spv(2)
                    Dim lfp As String = spv(3)
                    Dim lfn As String = spv(4)
                    Dim bBinaryvalue() As Byte = zipcopy(fp, fn, lfp, lfn)

                    Response.OutputStream.Write(bBinaryvalue, 0, bBinaryvalue.Length)
                Else

                    ' Timing covers dispatch and cache lookup; the 3000 ms threshold below flags
                    ' slow calls.
                    stopwatch.Start()

                    Dim sPBSPerfLogfn As String = "pbsperf.log"
                    Dim sFnStartTime As String = ""
                    Dim sPrevFn As String = ""

                    If spv.Length > 1 Then
                        ' The first argument is truncated to 1000 characters for the debug log
                        ' record.
                        sPrevFn = Mid(spv(1), 1, 1000)
                    End If

                    Dim sPBSPerfLogrecord As String = ""

                    ' When PbsDebug.log exists, it replaces pbsperf.log and receives a record both
                    ' before and after the call.
                    If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "PbsDebug.log") Then
                        sPBSPerfLogfn = "PbsDebug.log"
                        sFnStartTime = Now.ToString("dd/MMM/yy HH:mm:ss.ffff")
                        sPBSPerfLogrecord = sFnStartTime & "," & "      " & ", " & spv(0) & ", " & sPrevFn
                        updateVELVATIXPerfLog(AppDomain.CurrentDomain.BaseDirectory & sPBSPerfLogfn, sPBSPerfLogrecord)
                    End If

                    ' A cache hit skips dispatch entirely and reuses the stored reply.
                    If Not bServerRead Then

                        If strFn = "getfiledata" Then
                            Dim filename As String = spv(2)
                            Dim folderpath As String = spv(1)

                            threadResult = getFileData(folderpath, filename)

                        ElseIf strFn = "getcdx" Then

                            Dim filename As String = spv(3)
                            Dim folderpath As String = spv(2)
                            Dim tableName As String = spv(1)
                            threadResult = GetCDX(tableName, folderpath, filename)

                        ElseIf strFn = "getusercdx" Then

                            Dim filename As String = spv(3)
                            Dim folderpath As String = spv(2)
                            Dim tableName As String = spv(1)
                            Dim account As String = "N/A"
                            Dim uporss As String = "SVR"
                            Dim userrecid As String = ""
                            ' Account, source and user record id are optional trailing arguments
                            ' with defaults of "N/A", "SVR" and empty.
                            If spv.Length > 4 Then
                                account = spv(4)
                            End If
                            If spv.Length > 5 Then
                                uporss = spv(5)
                            End If
                            If spv.Length > 6 Then
                                userrecid = spv(6)
                            End If
                            threadResult = GetUserCDX(tableName, folderpath, filename, account, uporss, userrecid)  ' If sync process will call eventually to GetCDX()
                        ElseIf strFn = "getv12user" Then
                            Dim locuser As String = spv(1)
                            Dim password As String = spv(2)
                            Dim verify As Boolean = fnTrue(spv(3))
                            Dim ForceSignInSync As Boolean = fnTrue(spv(4))
                            Dim AlternateSync As Boolean = False
                            If spv.Length > 5 Then
                                AlternateSync = fnTrue(spv(5))
                            End If
                            threadResult = Getv12User(locuser, password, verify, ForceSignInSync, AlternateSync)
                        ElseIf strFn = "getmobileusercdx" Then
                            Dim filename As String = spv(2)
                            Dim tablename As String = spv(1)
                            Dim userID As String = ""
                            If spv.Length > 3 Then
                                userID = spv(3)
                            End If

                            threadResult = getMobileUserCDX(tablename, filename, userID)

                        ElseIf strFn = "clearserverdatacache" Then
                            If ClearServerCacheData() Then
                                threadResult = "Success"
                            Else
                                threadResult = errorMessage
                            End If
                        Else
                            ' Any other function changes the affinity of the whole process.
                            ' SingleCore.ini gives mask 1, the first processor. Otherwise, with
                            ' more than two processors and no AllCores.ini, it gives mask 3, the
                            ' first two processors.
                            If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "SingleCore.ini") Then
                                System.Diagnostics.Process.GetCurrentProcess.ProcessorAffinity = 1
                            Else
                                If System.Environment.ProcessorCount > 2 Then
                                    If Not System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "AllCores.ini") Then
                                        System.Diagnostics.Process.GetCurrentProcess.ProcessorAffinity = 3 'use the first two processors for single processing
                                    End If
                                End If
                            End If

                            ' The backend call runs on its own STA thread with en-AU culture, so
                            ' number and date formatting do not depend on the server's culture.
                            ' Join makes the request wait for it, and the result comes back only
                            ' through the threadResult field.
                            Dim i As New System.Threading.Thread(AddressOf Me.callPeachDataServer)
                            i.SetApartmentState(ApartmentState.STA)
                            i.CurrentCulture = New CultureInfo("en-AU")

                            i.Start(spv)
                            i.Join()
                            threadResult = Me.threadResult

                        End If
                        ' Only successful replies are cached, since results starting with "!" are
                        ' errors. Entries expire 300 seconds after insertion regardless of use.
                        If bServerWrite And (Not bServerRead) And Mid(threadResult, 1, 1) <> "!" Then
                            Cache.Insert(strCacheKey, threadResult, Nothing, DateTime.Now.AddSeconds(300), TimeSpan.Zero)
                        End If
                    End If

                    stopwatch.Stop()

                    ' Known database error texts are replaced with numbered generic messages, and
                    ' any connection password text is masked before logging and sending.
                    If Mid(threadResult, 1, 1) = "!" Then
                        If InStr(LCase(threadResult), "read-only") > 0 Then threadResult = "!Request not processed. Please try again. (301) "
                        If InStr(LCase(threadResult), "currently locked") > 0 Then threadResult = "!Request not processed. Please try again. (302) "
                        If InStr(LCase(threadResult), "couldn't find file") > 0 And InStr(LCase(threadResult), "pbs.mdb") > 0 Then threadResult = "!Request not processed. Please try signing out and in again. (303) "
                        If InStr(LCase(threadResult), "could not lock file") > 0 Then threadResult = "!Request not processed. Please try again. (304) "
                        threadResult = threadResult.Replace("PWD=" & dbPwd, "PWD=******")
                    End If

                    Dim errorMsg As String = " "
                    Dim perfContent As String = " "
                    Dim logContent As String = strContents
                    ' For sign-in functions only the function name is logged, keeping credentials
                    ' out of the log.
                    If strFn = "verifyuser" Or strFn = "verifyusersql" Or strFn = "verifyv12user" Or strFn = "getv12user" Or strFn = "getpoluser" Or strFn = "verifypoluser" _
                                Or strFn = "getmobileusercdx" Or strFn = "getmobileuserpdx" Then
                        logContent = strFn
                    End If
                    ' A call slower than 3000 ms is marked "*" and its request content is logged.
                    ' An error reply logs its message and content instead.
                    If stopwatch.ElapsedMilliseconds > 3000 Then
                        errorMsg = "*"
                        perfContent = logContent
                    End If

                    If Mid(threadResult, 1, 1) = "!" Then
                        errorMsg = threadResult
                        perfContent = logContent
                    End If

                    ' Seconds with three decimals plus the cache marker; for example, 1234 ms with
                    ' a cache hit gives "1.234 #".
                    Dim strElapsedTime As String = (stopwatch.ElapsedMilliseconds / 1000).ToString("0.##0") & strMarker

                    If LCase(sPBSPerfLogfn) = "pbsdebug.log" Then
                        sPBSPerfLogrecord = sFnStartTime & ", " & strElapsedTime & ", " & errorMsg & ", " & perfContent
                        updateVELVATIXPerfLog(AppDomain.CurrentDomain.BaseDirectory & sPBSPerfLogfn, sPBSPerfLogrecord)
                    Else
                        sPBSPerfLogrecord = Now.ToString("dd/MMM/yy HH:mm:ss") & ", " & strElapsedTime & ", " & userIP & ", " & spv(0) & ", " & perfContent & ", " & errorMsg
                        updateVELVATIXPerfLog(AppDomain.CurrentDomain.BaseDirectory & sPBSPerfLogfn, sPBSPerfLogrecord)
                    End If

                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Cache.SetCacheability(HttpCacheability.NoCache)

                    ' Replies to "#@!"-prefixed requests go back through encData with False.
                    If encryptData = True Then
                        threadResult = encData(threadResult, False)
                    End If

                    Response.Write(threadResult)

                End If

            Else

                ' The status branch for an empty body. It only probes a database when
                ' ./database/pbz.mdb exists; otherwise it reports the version with an empty
                ' status.
                Response.ContentType = "text/plain"
                Response.AddHeader("Access-Control-Allow-Origin", "*")
                Response.Cache.SetCacheability(HttpCacheability.NoCache)
                Dim DBConnection As String = ""
                Dim DBConn As String = ""

                If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "./database/pbz.mdb") Then
                    Dim dbVersion2 As String = ""
                    Dim dbName As String = ""
                    Dim dbConnection2 As String = System.AppDomain.CurrentDomain.BaseDirectory & "dbConnection.ini"
                    If System.IO.File.Exists(dbConnection2) Then

                        ' dbConnection.ini holds a folder path. It is trimmed, stripped of line
                        ' breaks and given a trailing separator. It is discarded if pbs.mdb is not
                        ' in that folder.
                        DBConn = readFile(dbConnection2)
                        If DBConn > "" Then
                            DBConn = Trim(DBConn).Replace(Chr(10), "").Replace(Chr(13), "")
                            If Not Right(DBConn, 1) = Path.DirectorySeparatorChar Then
                                DBConn = DBConn & Path.DirectorySeparatorChar
                            End If
                            If Not System.IO.File.Exists(DBConn & "pbs.mdb") Then
                                DBConn = ""
                            End If
                        End If
                    End If
                    If isSQLConnection() Then
                        Dim objPeachDataServer As New PeachDataServerSQL.WelriNia
                        dbVersion2 = " DBVersionSQL"
                        DBConnection = objPeachDataServer.GetPBSDataSQLDX("SELECT name FROM master.sys.databases WHERE name NOT IN ('master', 'tempdb', 'model', 'msdb');", "", "", 0, False)
                        dbName = DBConnection
                    Else
                        If accessVersion() = 12 Then
                            Dim objPeachDataServer As New QuasaNo.JalneRio
                            dbVersion2 = " DBVersion12"
                            Dim strConn As String = "pbs.mdb"
                            ' Without a configured folder, the bundled pbz.mdb under ./database or
                            ' ./database/12 is queried instead.
                            If DBConn = "" Then
                                DBConn = "./database/12"
                                strConn = "pbz.mdb"
                            End If
                            DBConnection = objPeachDataServer.GetPBSDataDX("Select Name,PbsDate from Info", DBConn, strConn, 0, False, "", "", False, "")
                        Else
                            Dim objPeachDataServer As New QuasaNo.JalneRio
                            dbVersion2 = " DBVersion2"
                            Dim strConn As String = "pbs.mdb"
                            If DBConn = "" Then
                                DBConn = "./database"
                                strConn = "pbz.mdb"
                            End If
                            DBConnection = objPeachDataServer.GetPBSDataDX("Select Name,PbsDate from Info", DBConn, strConn, 0, False, "", "", False, "")
                        End If
                    End If

                    ' A reply starting with "!" means the probe failed. "Operating" is reported
                    ' for a configured folder and "Yes" for the bundled database; dbName is filled
                    ' only by the SQL query.
                    If Mid(DBConnection, 1, 1) = "!" Then
                        DBConnection = "DB Connection = No"
                    Else
                        If InStr(DBConn, "./database") = 0 Then
                            DBConnection = "DB Connection = Operating:" & dbVersion2 & " " & dbName
                        Else
                            DBConnection = "DB Connection = Yes:" & dbVersion2 & " " & dbName
                        End If
                    End If

                End If
                Response.Write("POL Version: " & POLVersion & " : " & DBConnection)
            End If

        Catch ex As Exception
            ' Key failures, token errors and any other exception reach the client as "!" followed
            ' by the message.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Dim mContainerString As String = "!" & ex.Message
            Response.ContentType = "text/plain"
            Response.AddHeader("Access-Control-Allow-Origin", "*")
            Response.Cache.SetCacheability(HttpCacheability.NoCache)
            Response.Write(mContainerString)

        End Try

    End Sub

    ''' <summary>
    ''' With no key, every cache entry is removed; otherwise only the entry whose key matches. It
    ''' returns False and sets errorMessage if enumeration or removal throws.
    ''' </summary>
    Friend Function ClearServerCacheData(Optional key As String = "") As Boolean
        Try
            For Each item As DictionaryEntry In HttpContext.Current.Cache
                If key = "" Or key = item.Key Then
                    HttpContext.Current.Cache.Remove(item.Key)
                End If
            Next
            Return True

        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Lists cache keys, one per row, optionally followed by the separator and the value. Example:
    ''' key "a" with value "b" and IncludeData gives "a|b" plus CRLF. On failure it returns the
    ''' exception message itself, with no "!" prefix.
    ''' </summary>
    Friend Function getServerCacheData(Optional ByVal IncludeData As Boolean = False, Optional ByVal rowSeperator As String = vbCrLf, Optional dataseperator As String = "|") As String

        Try
            Dim strData As String = ""
            For Each item As DictionaryEntry In HttpContext.Current.Cache
                If IncludeData Then
                    strData = strData & item.Key & dataseperator & HttpContext.Current.Cache(item.Key) & rowSeperator
                Else
                    strData = strData & item.Key & rowSeperator
                End If

            Next
            Return strData

        Catch ex As Exception
            errorMessage = ex.Message
            Return errorMessage
        End Try
    End Function

    ''' <summary>
    ''' Runs on the worker thread started by Page_Load. It picks the SQL or Access backend, passes
    ''' the client address, and forwards the argument array whose first element is the function
    ''' name. The result is stored in threadResult because the thread's return value is not read,
    ''' and errors are stored with a "!" prefix.
    ''' </summary>
    Friend Function callPeachDataServer(ByVal rp As String()) As String

        Dim strResult As String = ""

        Try

            If isSQLConnection() Then
                Dim objPeachDataServer As New PeachDataServerSQL.WelriNia
                objPeachDataServer.userIP = userIP
                strResult = objPeachDataServer.getFunction(rp)
            Else
                If accessVersion() = 12 Then
                    Dim objPeachDataServer As New QuasaNo.JalneRio
                    objPeachDataServer.userIP = userIP
                    strResult = objPeachDataServer.getFunction(rp)
                Else
                    Dim objPeachDataServer As New QuasaNo.JalneRio
                    objPeachDataServer.userIP = userIP
                    strResult = objPeachDataServer.getFunction(rp)
                End If
            End If

            threadResult = strResult
            Return strResult

        Catch ex As Exception
            threadResult = "!" & ex.Message
            Return "!" & ex.Message
        End Try

    End Function
End Class
End Namespace
