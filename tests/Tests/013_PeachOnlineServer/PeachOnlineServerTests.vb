' Tests the peach online server page two ways: by posting form bodies to the shared web host over
' HTTP, and by calling one in-process PeachOnlineServer object directly. xUnit builds a new
' instance of this class for each fact, so each test gets its own random id and its own temp
' folder. That folder is seeded with a.txt and b.txt, and Dispose deletes it. Keyed requests go
' through the page's own client. Tests that build keys themselves must first fetch the server
' token into GlobalSettings.mToken and then call fnKey. Inserted rows are not removed here, so
' keeping one run's rows apart rests on the random id.
Imports System.IO
Imports System.Net

' The jobs of 013's page /peachonline/peachonlineserver.aspx over HTTP on the web host, and of its
' class as 001/003/006/008/009 call it in-process. Keyed calls go through the page's own client
' (getServerDataDX), which adds the per-call key.
Public Class PeachOnlineServerTests
    Implements IDisposable

    Private ReadOnly pol As New PeachOnlineServer.PeachOnlineServer()
    ''' <summary>
    ''' This is T plus six digits from 100000 to 999999, for example T482913. Part numbers and
    ''' usernames built from it keep this test's rows apart in the shared databases.
    ''' </summary>
    Private ReadOnly id As String = "T" & New Random().Next(100000, 999999)
    ''' <summary>
    ''' PEACH_DATA wins when it is set. Otherwise the path is run/data, four levels above the test
    ''' binaries, made absolute so it can be stored in a Users row and compared as text.
    ''' </summary>
    Private ReadOnly data As String = If(Environment.GetEnvironmentVariable("PEACH_DATA"), Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../run/data")))
    ''' <summary>
    ''' The "N" format gives a GUID without dashes, so each test gets a unique temp folder name.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "pol" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' CreateDirectory makes dir and its out subfolder in one call. a.txt holds 10 bytes and b.txt
    ''' holds 6, and the size, block and copy checks below rely on those lengths.
    ''' </summary>
    Public Sub New()
        WebHost.EnsureStarted()
        Directory.CreateDirectory(Path.Combine(dir, "out"))
        File.WriteAllText(Path.Combine(dir, "a.txt"), "0123456789")
        File.WriteAllText(Path.Combine(dir, "b.txt"), "second")
    End Sub

    ''' <summary>
    ''' The recursive delete also removes copies, zips and the data folder that tests made under
    ''' dir.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' WebClient throws WebException on an HTTP error status, so a failing page fails the test
    ''' instead of returning text.
    ''' </summary>
    Private Function Post(page As String, body As String) As String
        Using wc As New WebClient
            wc.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            Return wc.UploadString("http://" & WebHost.Address & "/peachonline/" & page, body)
        End Using
    End Function

    ''' <summary>
    ''' The page's client adds the per-call key, so callers need no token of their own.
    ''' </summary>
    Private Function Keyed(query As String) As String
        Return pol.getServerDataDX(WebHost.Address, query)
    End Function

    ''' <summary>
    ''' Inserts part id with description Brake pad and stock 7. Later reads check these same values.
    ''' </summary>
    Private Sub AddProduct()
        Assert.Equal("Success", Keyed("f=updatesql&sql=INSERT INTO Product (Part, Descr, InStkQty) VALUES ('" & id & "', 'Brake pad', 7)&lcn=./database&db=pbs.mdb"))
    End Sub

    <Fact>
    Public Sub EmptyRequestGivesVersionAndDatabaseState()
        ' With an empty body no function is named, and the page answers with its version and
        ' database status.
        Assert.StartsWith("POL Version: *20210609 : DB Connection = Operating: DBVersion12", Post("peachonlineserver.aspx", ""))
    End Sub

    <Fact>
    Public Sub KeyMadeWithTheDailyTokenIsAcceptedAndOthersRefused()
        ' The part 'none' matches no row, so the answer is just the count and header, 0~_Part,
        ' whatever else is in the table.
        Dim q = "f=getcdx&sql=SELECT Part FROM Product WHERE Part = 'none'&lcn=./database&db=pbs.mdb"
        ' fnKey builds the key from mToken, so the token has to be set before the keyed post.
        VeldaLor.GlobalSettings.mToken = Post("peachonlineserver.aspx", "f=getservertoken")
        Assert.Equal("0~_Part", Post("peachonlineserver.aspx", VeldaLor.GlobalSettings.fnKey(q)))
        ' A supplied but stale key and a missing key get two different refusals.
        Assert.StartsWith("!KVE:Session has expired", Post("peachonlineserver.aspx", q & "&key=12345678O1"))
        Assert.StartsWith("!KVE:Session Key not valid", Post("peachonlineserver.aspx", q))
    End Sub

    <Fact>
    Public Sub SignInGivesTheUsersRowWithoutItsPassword()
        ' The username is stored in upper case while the sign-in below sends lower case, so this
        ' shows the lookup ignores case.
        Assert.Equal("Success", Keyed("f=updatesql&sql=INSERT INTO Users (Username, CustomerName, Name, Password, DataPath, ExternalServerIP) VALUES ('" & id & "_ADMIN', 'Acme', 'Ann', 'pw1', '" & data & "', '" & WebHost.Address & "')&lcn=./&db=pbsusers.mdb"))
        Dim row = Post("peachonlineserver.aspx", "f=getv12user&user=" & id & "_admin&pwd=pw1&internal=false&sync=false")
        ' The password field comes back masked as six asterisks.
        Assert.Contains(id & "_ADMIN~_Acme~_Ann~_******~_" & data, row)
        Assert.Equal("!Invalid Username and Password", Post("peachonlineserver.aspx", "f=getv12user&user=" & id & "_admin&pwd=pw2&internal=false&sync=false"))
        ' user lookup, logged in the site's UserLog.txt, and the mobile sign-in handed on to the user's data server
        Assert.Contains(id & "_ADMIN~_Acme~_Ann~_pw1", Post("peachonlineserver.aspx", "f=getusercdx&sql=SELECT * FROM Users WHERE Username = '" & id & "_ADMIN'&lcn=./&db=pbsusers.mdb&acct=A1&meth=SVR"))
        ' PEACH_RUN overrides the web root. Otherwise it is run/web, where the site writes its
        ' logs.
        Dim run = If(Environment.GetEnvironmentVariable("PEACH_RUN"), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../run/web"))
        ' The log line carries meth SVR and acct A1 from the request, the caller's address, the
        ' username and a masked password.
        Assert.Contains(File.ReadAllLines(Path.Combine(run, "sites/peachonline/UserLog.txt")), Function(l) l.Contains(",SVR,A1,127.0.0.1," & id & "_ADMIN,*****,Acme,Ann,"))
        Assert.Equal("!Invalid Username and Password", Post("peachonlineserver.aspx", "f=getmobileusercdx&u=" & id & "_BOB&pwd=pw2&type=MOB"))
        ' the failed sign-ins are in the performance log without their passwords
        Assert.DoesNotContain(File.ReadAllLines(Path.Combine(run, "sites/peachonline/pbsperf.log")), Function(l) l.Contains(id) And l.Contains("pw2"))
        ' These rows give BOB a password and mobile access and turn on the global mobile option,
        ' all in UserList, and each insert must report Success.
        For Each v In {"'" & id & "_BOB', 'password', 'pw1'", "'" & id & "_BOB', 'mobile_access', 'true'", "'V12Global', 'option_allowmobileaccess', 'true'"}
            Assert.Equal("Success", Keyed("f=updatesql&sql=INSERT INTO UserList (username, field, [Value]) VALUES (" & v & ")&lcn=./database&db=pbs.mdb"))
        Next
        ' A UserOpt row comes back in the options array of the mobile answer.
        Assert.Equal("Success", Keyed("f=updatesql&sql=INSERT INTO UserOpt (username, field, [value]) VALUES ('" & id & "_BOB', 'mob_stock', 'true')&lcn=./database&db=pbs.mdb"))
        ' This is an exact match: serverurl is the web host and options holds only the one
        ' mob_stock row.
        Assert.Equal("{""apikey"":""1"",""serverurl"":""http://" & WebHost.Address & """,""logodate"":"""",""pdabeta"":""False"",""options"":[{""field"":""mob_stock"",""value"":""true""}]}",
                     Post("peachonlineserver.aspx", "f=getmobileusercdx&u=" & id & "_BOB&pwd=pw1&type=MOB"))
    End Sub

    <Fact>
    Public Sub TableReadsGiveTheRows()
        AddProduct()
        ' EndsWith skips the header and the row index and checks only the row's values.
        Assert.EndsWith("~_" & id & "~_Brake pad", Keyed("f=getcdx&sql=SELECT Part, Descr FROM Product WHERE Part = '" & id & "'&lcn=./database&db=pbs.mdb"))
        Assert.EndsWith("~_" & id & "~_7", pol.GetPBSDataDXObj(New Object() {"SELECT Part, InStkQty FROM Product WHERE Part = '" & id & "'", "Product", data, "pbs.mdb", 0, False, "", False, ""}))
    End Sub

    <Fact>
    Public Sub UpdateReadsBackOverHttp()
        AddProduct()
        ' The in-process update names the absolute data folder, and the HTTP read of ./database
        ' sees it, so both reach the same file.
        Assert.Equal("Success", pol.UpdateSQLObj(New Object() {"UPDATE Product SET Descr = 'Disc pad' WHERE Part = '" & id & "'", data, "pbs.mdb", "", False, ""}))
        Assert.EndsWith("~_Disc pad", Keyed("f=getpbsdatadx&sql=SELECT Descr FROM Product WHERE Part = '" & id & "'&lcn=./database&db=pbs.mdb"))
    End Sub

    <Fact>
    Public Sub CachedCallAnswersFromMemoryUntilCleared()
        VeldaLor.GlobalSettings.mToken = Post("peachonlineserver.aspx", "f=getservertoken")
        ' The underscore-prefixed call is the one whose answer the page keeps in memory.
        Dim q = VeldaLor.GlobalSettings.fnKey("f=_getfiledata&folder=" & dir & "&file=a.txt")
        Assert.Equal("0123456789", Post("peachonlineserver.aspx", q))
        File.WriteAllText(Path.Combine(dir, "a.txt"), "changed")
        ' The file now says changed, but the old text still comes back, so the answer came from
        ' the cache.
        Assert.Equal("0123456789", Post("peachonlineserver.aspx", q))
        ' Clearing the cache needs no key.
        Assert.Equal("Success", Post("peachonlineserver.aspx", "f=clearserverdatacache"))
        Assert.Equal("changed", Post("peachonlineserver.aspx", q))
        ' a failed call is not kept: once its database is there, the same call reads it
        q = VeldaLor.GlobalSettings.fnKey("f=_getcdx&sql=SELECT Part FROM Product WHERE Part = 'none'&lcn=" & dir & "&db=x.mdb")
        ' x.mdb does not exist yet, so the read fails with an answer prefixed by !.
        Assert.StartsWith("!", Post("peachonlineserver.aspx", q))
        File.Copy(Path.Combine(data, "pbs.mdb"), Path.Combine(dir, "x.mdb"))
        ' If the failure had been cached, this would still return the error and not the empty
        ' result.
        Assert.Equal("0~_Part", Post("peachonlineserver.aspx", q))
    End Sub

    <Fact>
    Public Sub ForwardingToAServerGetsItsAnswer()
        ' The answer relayed over HTTP must equal the engine's own in-process answer.
        Assert.Equal(New QuasaNo.JalneRio().getFunction(New String() {"getversion"}), pol.getServerDataDX(WebHost.Address, "f=getversion"))
        ' a read the engine hands on to the server named in serverip
        AddProduct()
        ' serverip makes the page hand the read on to that server, which here is the same host.
        Assert.EndsWith("~_" & id & "~_7", Keyed("f=getpbsdatadx&sql=SELECT Part, InStkQty FROM Product WHERE Part = '" & id & "'&lcn=./database&db=pbs.mdb&maxrecs=0&typeData=False&serverip=" & WebHost.Address))
        Assert.EndsWith("~_" & id & "~_7", New QuasaNo.UpdateInvoice().GetPBSDataDX("SELECT Part, InStkQty FROM Product WHERE Part = '" & id & "'", "./database", "pbs.mdb", 0, False, WebHost.Address))
        ' An unreachable server yields an answer prefixed by ! instead of an exception.
        Assert.StartsWith("!", pol.getServerDataDX("127.0.0.1:9", "f=getversion"))
    End Sub

    <Fact>
    Public Sub FileDataComesOverHttp()
        Assert.Equal("0123456789", Keyed("f=getfiledata&folder=" & dir & "&file=a.txt"))
        ' Without a key, the non-underscore file call is refused.
        Assert.StartsWith("!KVE:Session Key not valid", Post("peachonlineserver.aspx", "f=getfiledata&folder=" & dir & "&file=a.txt"))
    End Sub

    <Fact>
    Public Sub BinaryBlocksFromTheServerAppendIntoACopy()
        ' Offset 0 with length 4 copies 0123 and returns 4. The next call asks for 100 bytes from
        ' offset 4 and gets the 6 that remain, so 4+6=10 and the copy matches the source.
        Assert.Equal("4", pol.appendBinarydata(WebHost.Address, dir, "a.txt", Path.Combine(dir, "out"), "a.txt", 0, 4))
        Assert.Equal("6", pol.appendBinarydata(WebHost.Address, dir, "a.txt", Path.Combine(dir, "out"), "a.txt", 4, 100))
        Assert.Equal("0123456789", File.ReadAllText(Path.Combine(dir, "out", "a.txt")))
        ' A missing source gives a message prefixed by two ! characters, and the target is not
        ' made.
        Assert.Equal("!!File not found", pol.appendBinarydata(WebHost.Address, dir, "none.txt", Path.Combine(dir, "out"), "n.txt", 0, 4))
    End Sub

    <Fact>
    Public Sub ZipFromTheServerExtractsIntoTheLocalFolder()
        ' All *.txt files in dir are zipped on the server and extracted into out, and b.txt
        ' arrives intact.
        Assert.StartsWith("Success:", pol.zipcopyextract(WebHost.Address, dir, "*.txt", Path.Combine(dir, "out"), "files.zip", True))
        Assert.Equal("second", File.ReadAllText(Path.Combine(dir, "out", "b.txt")))
    End Sub

    <Fact>
    Public Sub UploadedFileDownloadsAsTheSameData()
        ' The value 250 is above 127, so the round trip also covers a non-ASCII byte.
        Dim bytes = Convert.ToBase64String(New Byte() {1, 2, 250})
        Assert.Equal("Success:", pol.uploadFile(dir, "up.bin", bytes))
        Assert.Equal(bytes, pol.downloadFile(dir, "up.bin"))
    End Sub

    <Fact>
    Public Sub CopyFilesCopiesEachNamedFile()
        ' The names are comma-separated, and the copy folder is created since it did not exist.
        Assert.Equal("Success", pol.copyFiles(dir, "a.txt,b.txt", Path.Combine(dir, "copy"), True))
        Assert.Equal("second", File.ReadAllText(Path.Combine(dir, "copy", "b.txt")))
        ' one file, named with the Windows separators the callers build (009's backups)
        Assert.Equal("Success", pol.copyfileOBJ(New Object() {"", dir & "\a.txt", dir & "\copy\old\a.txt", True, False}))
        Assert.Equal("0123456789", File.ReadAllText(Path.Combine(dir, "copy", "old", "a.txt")))
    End Sub

    <Fact>
    Public Sub CopyWithFallbackTakesFoldersAndFilesNamedWithUnderscores()
        ' each entry is target_source_fallback (003's and 009's rebuild), the fallback may be left empty
        Dim d As String = Directory.CreateDirectory(Path.Combine(dir, "store_1")).FullName
        ' The first entry splits into target d/pbs.mdb, source dir/a.txt and fallback d/old.mdb.
        ' The name store_1 and the file b_copy.txt contain underscores, and the second entry's
        ' fallback is empty, yet both copies land correctly.
        Assert.Equal("Success", pol.copyfileswithfallbackOBJ({d & "/pbs.mdb_" & dir & "/a.txt_" & d & "/old.mdb," & d & "/b_copy.txt_" & dir & "/b.txt_"}))
        Assert.Equal({"0123456789", "second"}, {File.ReadAllText(d & "/pbs.mdb"), File.ReadAllText(d & "/b_copy.txt")})
    End Sub

    <Fact>
    Public Sub FileListNamesTheFilesWithTheirSizes()
        ' The second name is b, yet row 2 reports b.txt, so a name without its extension still
        ' matches.
        Dim list = pol.GetFileListDXOBJ(New Object() {dir, "a.txt,b", True})
        ' The header comes first, then rows numbered from 1, and 10 and 6 are the seeded sizes.
        Assert.StartsWith("2~_FileName~_FileSize~_LastModified~_LastDate~|1~_a.txt~_10~_", list)
        Assert.Contains("~|2~_b.txt~_6~_", list)
    End Sub

    <Fact>
    Public Sub HashListHasOneHashPerBlock()
        ' A block size of 4 over 10 bytes gives 0123, 4567 and 89, so there are three hashes and
        ' the last covers the 2-byte tail.
        Dim hashes = pol.getHashArrayOBJ(New Object() {dir, "a.txt", 4}).Split(","c)
        Assert.Equal(3, hashes.Length)
        Assert.Equal(pol.GetMd5Hash(Text.Encoding.ASCII.GetBytes("89")), hashes(2))
    End Sub

    <Fact>
    Public Sub NewPeriodMovesTheDataOnAMonth()
        ' on a data folder of its own, made from the schema
        Dim own = Path.Combine(dir, "data")
        ' WaitForExit makes sure the script has built the data folder before SetNewPeriod opens
        ' it.
        Process.Start("sh", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../011_QuasaNo/src/Database/mkdata.sh") & " " & own).WaitForExit()
        Assert.Equal("Success", New PeachOnlineServer.GenerateStatistics().SetNewPeriod(own))
        ' After one new period, the Info row holds 01/02/2024 and period 2.
        Assert.EndsWith("~_01/02/2024~_2", pol.GetPBSDataDXObj(New Object() {"SELECT PbsDate, PeriodNo FROM Info", "Info", own, "pbs.mdb", 0, False, "", False, ""}))
        ' the page's own read answers dates in the site's culture, en-AU: day first (d/MM/yyyy)
        Assert.EndsWith("~_1/02/2024", Keyed("f=getcdx&sql=SELECT PbsDate FROM Info&lcn=" & own & "&db=pbs.mdb"))
    End Sub

    <Fact>
    Public Sub SqlEditionMonthEndRequestsBuildTheirOwnFigures()
        Dim st As New QuasaNoStore()
        ' This gives the store a pbzsql.mdb made from pbz.mdb before the SQL-edition month end
        ' runs.
        Assert.Equal("Success", st.F("copyfile", st.Dir, "pbz.mdb", "pbzsql.mdb", "0"))
        st.Sql("update Customer set Total=120 where CustCode='C1'")
        st.Sql("update Supplier set Total=80 where SuppCode='SUP1'")
        st.Sql("update Product set InStkQty=5, AveCost=10 where Part='P1'")
        st.Sql("insert into ProdCsgn (Part, Area, InStkQty, AveCost) values ('P2', 'A1', 4, 10)")
        ' the SQL edition's marker, named as the class looks for it (beside the application on a server that runs it)
        Dim ini = AppDomain.CurrentDomain.BaseDirectory & "SQLConnection.ini"
        ' The class looks for this file beside the application. Finally deletes it so other tests
        ' keep the default edition.
        File.WriteAllText(ini, "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=c:\pbsvb\pbs.mdb;Persist Security Info=False;" & vbLf)
        Try
            Dim gs As New PeachOnlineServer.GenerateStatistics()
            ' An empty answer means success. Total becomes OpenBal (120 and 80), and stock times
            ' average cost becomes OpenVal: 5×10=50, then 4×10=40 for the consignment row.
            Assert.Equal("", gs.GenerateCustomerEOM(st.Dir, False))
            Assert.Equal("120", st.Value("select OpenBal from Customer where CustCode='C1'"))
            Assert.Equal("", gs.GenerateSupplierEOM(st.Dir, False))
            Assert.Equal("80", st.Value("select OpenBal from Supplier where SuppCode='SUP1'"))
            Assert.Equal("", gs.GenerateProductEOM(st.Dir, False))
            Assert.Equal("50", st.Value("select OpenVal from Product where Part='P1'"))
            Assert.Equal("", gs.GenerateProdCsgnEOM(st.Dir, False))
            Assert.Equal("40", st.Value("select OpenVal from ProdCsgn where Part='P2'"))
        Finally
            File.Delete(ini)
        End Try
    End Sub

    <Fact>
    Public Sub ReportsPageRendersTheProductRowsToPdf()
        AddProduct()
        ' the page reads its query values as digit pairs (two digits a character, code less 30)
        Dim enc = Function(s As String) String.Concat(s.Select(Function(c) (AscW(c) - 30).ToString("00")))
        Dim pdf = Post("Reports.aspx?rpt=" & enc("Product") & "&sql=" & enc("where Part = '" & id & "'") & "&lcn=" & enc("./database"), "__EVENTTARGET=&__EVENTARGUMENT=")
        Assert.StartsWith("%PDF", pdf)
        ' The PDF text shows each row as part, description and quantity separated by " | ".
        Assert.Contains(id & " | Brake pad | 7", pdf)
    End Sub

    <Fact>
    Public Sub ReportsPageWithoutAFormatValueStillServesReports()
        AddProduct()
        Dim enc = Function(v As String) String.Concat(v.Select(Function(c) (AscW(c) - 30).ToString("00")))
        ' a request with the report and its filter only: the format and data folder take their defaults
        Post("Reports.aspx?rpt=" & enc("Product") & "&sql=" & enc("where Part = '" & id & "'"), "__EVENTTARGET=&__EVENTARGUMENT=")
        Assert.StartsWith("%PDF", Post("Reports.aspx?rpt=" & enc("Product") & "&sql=" & enc("where Part = '" & id & "'") & "&lcn=" & enc("./database"), "__EVENTTARGET=&__EVENTARGUMENT="))
    End Sub
End Class
