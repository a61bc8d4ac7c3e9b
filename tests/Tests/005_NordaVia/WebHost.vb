' Starts the suite's web host (webhost.sh at the repo root) for tests that call its services, unless it answers already.
Public Module WebHost
    Public ReadOnly Property Address As String
        Get
            Return "127.0.0.1:" & If(Environment.GetEnvironmentVariable("PEACH_PORT"), "8080")
        End Get
    End Property

    Public Sub EnsureStarted()
        If Answers() Then Return
        Dim root As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
        Dim p As Process = Process.Start(New ProcessStartInfo("bash", root & "/webhost.sh start") With {.UseShellExecute = False})
        p.WaitForExit()
        Assert.True(Answers(), "web host did not start")
    End Sub

    ' The server's token for the day, as the v12 page gets it after sign-in (the host started first).
    Public Function ServerToken() As String
        EnsureStarted()
        Using c As New Net.WebClient
            Return c.UploadString("http://" & Address & "/peachonline/peachonlineserver.aspx", "f=getservertoken")
        End Using
    End Function

    Private Function Answers() As Boolean
        Try
            Using c As New Net.WebClient
                c.DownloadString("http://" & Address & "/peachonlineserver/Online.asmx")
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Module
