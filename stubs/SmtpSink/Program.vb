' Stand-in for the mail (SMTP) server the suite sends through: it answers on 127.0.0.1 the commands a mail client
' sends (EHLO/HELO, AUTH, MAIL, RCPT, DATA, RSET, NOOP, QUIT) and keeps each message it accepts as <n>.eml in the
' mail folder, headed by its envelope (X-Envelope-From/X-Envelope-To).
' Usage: mono SmtpSink.exe [port] [mail folder]   (default 2525 ./mail; bin/emailSettings.ini points at it)
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Module Program
    Private folder As String
    Private count As Integer

    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 2525)
        folder = Path.GetFullPath(If(args.Length > 1, args(1), "mail"))
        Directory.CreateDirectory(folder)
        count = Directory.GetFiles(folder, "*.eml").Length
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SMTP stand-in on 127.0.0.1:" & port & ", mail to " & folder)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                       Try
                                                           Session(client)
                                                       Catch ex As IOException ' the client left: only its session ends
                                                       End Try
                                                   End Sub)
        Loop
    End Sub

    Private Sub Session(client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim reader As New StreamReader(stream, Text.Encoding.ASCII)
            Dim writer As New StreamWriter(stream, Text.Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
            Dim from As String = "", rcpt As New List(Of String)
            writer.WriteLine("220 127.0.0.1 SMTP stand-in ready")
            Do
                Dim line As String = reader.ReadLine()
                If line Is Nothing Then Exit Do
                Dim cmd As String = line.ToUpperInvariant
                If cmd.StartsWith("EHLO") Then
                    writer.WriteLine("250-127.0.0.1") : writer.WriteLine("250-AUTH PLAIN LOGIN") : writer.WriteLine("250 8BITMIME")
                ElseIf cmd.StartsWith("HELO") Then
                    writer.WriteLine("250 127.0.0.1")
                ElseIf cmd.StartsWith("AUTH LOGIN") Then
                    Dim parts As String() = line.Split(" "c)
                    If parts.Length < 3 Then writer.WriteLine("334 VXNlcm5hbWU6") : reader.ReadLine()
                    writer.WriteLine("334 UGFzc3dvcmQ6") : reader.ReadLine()
                    ' Any user name and password are accepted, where a real server checks them and
                    ' answers 535 when they fail.
                    writer.WriteLine("235 2.7.0 Authentication successful")
                ElseIf cmd.StartsWith("AUTH") Then
                    ' AUTH PLAIN or any other mechanism succeeds at once without reading
                    ' credentials, whereas a real server first sends 334 when no initial response
                    ' is given, so a client that then sends its credentials line gets 502 here.
                    writer.WriteLine("235 2.7.0 Authentication successful")
                ElseIf cmd.StartsWith("MAIL FROM:") Then
                    from = line.Substring(10).Trim : rcpt.Clear() : writer.WriteLine("250 2.1.0 OK")
                ElseIf cmd.StartsWith("RCPT TO:") Then
                    rcpt.Add(line.Substring(8).Trim) : writer.WriteLine("250 2.1.5 OK")
                ElseIf cmd = "DATA" Then
                    If rcpt.Count = 0 Then writer.WriteLine("503 5.5.1 RCPT first") : Continue Do
                    writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                    Dim msg As New Text.StringBuilder
                    msg.Append("X-Envelope-From: " & from & vbCrLf & "X-Envelope-To: " & String.Join(", ", rcpt) & vbCrLf)
                    Do
                        Dim d As String = reader.ReadLine()
                        If d Is Nothing OrElse d = "." Then Exit Do
                        msg.Append(If(d.StartsWith(".."), d.Substring(1), d) & vbCrLf)
                    Loop
                    Dim n As Integer = Threading.Interlocked.Increment(count)
                    File.WriteAllText(Path.Combine(folder, n.ToString("00000") & ".eml"), msg.ToString)
                    writer.WriteLine("250 2.0.0 OK queued as " & n)
                ElseIf cmd = "RSET" Then
                    from = "" : rcpt.Clear() : writer.WriteLine("250 2.0.0 OK")
                ElseIf cmd = "NOOP" Then
                    writer.WriteLine("250 2.0.0 OK")
                ElseIf cmd = "QUIT" Then
                    writer.WriteLine("221 2.0.0 Bye") : Exit Do
                Else
                    writer.WriteLine("502 5.5.2 Command not recognised")
                End If
            Loop
        End Using
    End Sub
End Module
