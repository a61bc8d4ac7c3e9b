Imports DAO = Microsoft.Office.Interop.Access.Dao

' 008's report service called over HTTP on the web host as 009 calls it, on made-up store data, with the outside-server
' stand-ins (stubs/) started once for the test run.
Public Module ReportServiceHost
    Public ReadOnly Root As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
    Public ReadOnly MailFolder As String = IO.Path.Combine(Root, "run/mail")
    Private ReadOnly started As New List(Of Process)
    ' The store stand-ins the requests name go on ports beside this run's web host, apart from other runs' (Xero's, Neto's and
    ' the mail server's are settings: 008's web.config and bin/emailSettings.ini).
    Public ReadOnly StubPort As Integer = CInt(If(Environment.GetEnvironmentVariable("PEACH_PORT"), "8080")) + 50
    Public ReadOnly SmtpPort As Integer = StubPort


    Public Function PageUrl(page As String) As String
        Return "http://" & WebHost.Address & "/peachreport/" & page
    End Function

    ' A value in the request's digit form, which the service reads back with alphaX.
    Public Function Alpha(s As String) As String
        Return String.Concat(s.Select(Function(c) (AscW(c) - 30).ToString("00")))
    End Function

    ' Posts the function name and its values in order, as 009 does; the reply as bytes.
    Public Function PostBytes(fn As String, ParamArray values() As String) As Byte()
        WebHost.EnsureStarted()
        Dim body As String = "f=" & fn & String.Concat(values.Select(Function(v, i) "&p" & i & "=" & Uri.EscapeDataString(v)))
        Using c As New Net.WebClient
            c.Headers(Net.HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
            Return c.UploadData(PageUrl("PeachReportService.aspx"), Text.Encoding.UTF8.GetBytes(body))
        End Using
    End Function

    Public Function Post(fn As String, ParamArray values() As String) As String
        Return Text.Encoding.UTF8.GetString(PostBytes(fn, values))
    End Function

    ' A new store folder holding every database of the schema, with the given rows put into its pbs.mdb.
    Public Function NewStore(ParamArray sql() As String) As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "store" & Guid.NewGuid.ToString("N"))
        Process.Start(New ProcessStartInfo("sh", Root & "/011_QuasaNo/src/Database/mkdata.sh " & dir) With {.UseShellExecute = False}).WaitForExit()
        Exec(dir & "/pbs.mdb", sql)
        Return dir
    End Function

    ' Leaves a report snapshot in the site's Reports/peachrpt.mdb (PeachRpt.Store), as the till leaves it for the report pages.
    Public Sub Snapshot(reportText As String)
        WebHost.EnsureStarted()
        Exec(If(Environment.GetEnvironmentVariable("PEACH_RUN"), Root & "/run/web") & "/sites/peachreport/Reports/peachrpt.mdb", "INSERT INTO Store (ReportText) VALUES ('" & reportText & "')")
    End Sub

    Public Sub Exec(file As String, ParamArray sql() As String)
        Dim db As DAO.Database = New DAO.DBEngine().OpenDatabase(file)
        For Each s In sql : db.Execute(s) : Next
        db.Close()
    End Sub

    ' Starts stand-in stubs/<name> on the port unless something answers there already.
    Public Sub Stub(name As String, port As Integer, ParamArray args() As String)
        If Answers(port) Then Return
        SyncLock started
            If started.Count = 0 Then AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() started.ForEach(Sub(p) If Not p.HasExited Then p.Kill())
            started.Add(Process.Start(New ProcessStartInfo("mono", String.Join(" ", {Root & "/stubs/" & name & "/bin/Debug/" & name & ".exe", port.ToString}.Concat(args))) With {
                        .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}))
        End SyncLock
        For i As Integer = 1 To 50
            If Answers(port) Then Return
            Threading.Thread.Sleep(200)
        Next
        Assert.True(False, name & " did not start")
    End Sub

    Private Function Answers(port As Integer) As Boolean
        Try
            Using c As New Net.Sockets.TcpClient("127.0.0.1", port)
                Return True
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function
End Module
