' Stand-in for the SMS gateway REST API, answering on 127.0.0.1 the endpoints 008 PeachReportService calls:
' POST /sms/send and /sms/price (a "messages" list of body/to/from/custom_string), GET /statistics/sms and /account.
' It prices each message by its 160-character parts, keeps the messages sent, takes their price off the account
' balance and counts them in the statistics; a number that is not digits (with an optional +) is refused.
' Usage: mono SmsServer.exe [port] [username] [api_key] [balance]   (default 8195 sms_user sms_key 10.00; the API
' address of a request is http://127.0.0.1:<port>)
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization

Module Program
    Private Const PartPrice As Decimal = 0.077D
    Private ReadOnly json As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}
    Private ReadOnly sent As New List(Of Dictionary(Of String, Object))
    Private user As String = "sms_user", apiKey As String = "sms_key"
    Private balance As Decimal = 10D

    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8195)
        If args.Length > 2 Then user = args(1) : apiKey = args(2)
        If args.Length > 3 Then balance = CDec(args(3))
        ' A plain HTTP server on a socket: the client names the gateway's own host in its Host header, which an
        ' HttpListener bound to 127.0.0.1 would refuse.
        Dim listener As New Net.Sockets.TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SMS gateway stand-in on http://127.0.0.1:" & port)
        Do
            Using client As Net.Sockets.TcpClient = listener.AcceptTcpClient(), stream As Net.Sockets.NetworkStream = client.GetStream()
                Dim reader As New StreamReader(stream, Text.Encoding.ASCII)
                Dim line As String = reader.ReadLine()
                If line Is Nothing Then Continue Do
                Dim request As String() = line.Split(" "c)
                Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Do
                    Dim h As String = reader.ReadLine()
                    If String.IsNullOrEmpty(h) Then Exit Do
                    headers(h.Substring(0, h.IndexOf(":"c))) = h.Substring(h.IndexOf(":"c) + 1).Trim
                Loop
                Dim body(If(headers.ContainsKey("Content-Length"), CInt(headers("Content-Length")), 0) - 1) As Char
                If body.Length > 0 Then reader.ReadBlock(body, 0, body.Length)
                Dim status As Integer = 200
                Dim answer As Object
                If Not headers.ContainsKey("Authorization") OrElse headers("Authorization") <> "Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(user & ":" & apiKey)) Then
                    status = 401
                    answer = Result(401, "INVALID_CREDENTIALS", "Your Username or Unique Key is incorrect.", Nothing)
                Else
                    Try
                        answer = Act(request(1).Split("?"c)(0).TrimEnd("/"c), New String(body))
                    Catch ex As Exception
                        status = 400
                        answer = Result(400, "MISSING_REQUIRED_FIELDS", ex.Message, Nothing)
                    End Try
                End If
                Dim b As Byte() = Text.Encoding.UTF8.GetBytes(json.Serialize(answer))
                Dim head As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.1 " & status & If(status = 200, " OK", " Error") & vbCrLf & "Content-Type: application/json" & vbCrLf &
                                                                   "Content-Length: " & b.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                stream.Write(head, 0, head.Length)
                stream.Write(b, 0, b.Length)
            End Using
        Loop
    End Sub

    Private Function Result(code As Integer, resp As String, msg As String, data As Object) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {{"http_code", code}, {"response_code", resp}, {"response_msg", msg}, {"data", data}}
    End Function

    Private Function Act(path As String, body As String) As Object
        If path.EndsWith("/account") Then Return Result(200, "SUCCESS", "Here's your account", New With {.username = user, .balance = balance.ToString("0.00"), .currency = New With {.currency_name_short = "AUD"}})
        If path.EndsWith("/statistics/sms") Then
            Return Result(200, "SUCCESS", "Here are some statistics", New With {.total_messages = sent.Count,
                          .total_price = sent.Sum(Function(m) CDec(m("message_price"))).ToString("0.0000"),
                          .by_status = sent.GroupBy(Function(m) m("status")).ToDictionary(Function(g) g.Key.ToString, Function(g) g.Count)})
        End If
        Dim sending As Boolean = path.EndsWith("/sms/send")
        If Not sending AndAlso Not path.EndsWith("/sms/price") Then Return Result(404, "NOT_FOUND", "Resource not found", Nothing)
        Dim messages As New List(Of Dictionary(Of String, Object))
        For Each m As Dictionary(Of String, Object) In CType(CType(json.DeserializeObject(body), Dictionary(Of String, Object))("messages"), Object())
            Dim text As String = m("body") & ""
            Dim ok As Boolean = Regex.IsMatch(m("to") & "", "^\+?\d{6,15}$")
            ' Parts are counted at 160 characters each, so 307 characters make 2 parts (0.154); in
            ' concatenated GSM SMS each part of a long message holds only 153 characters, which
            ' would make 3.
            Dim price As Decimal = If(ok, Math.Max(1, Math.Ceiling(text.Length / 160)) * PartPrice, 0D)
            messages.Add(New Dictionary(Of String, Object) From {{"to", m("to")}, {"from", m("from")}, {"body", text},
                         {"custom_string", m("custom_string")}, {"message_id", Guid.NewGuid.ToString.ToUpper},
                         {"message_parts", Math.Ceiling(text.Length / 160)}, {"message_price", price.ToString("0.0000")},
                         {"status", If(ok, "SUCCESS", "INVALID_RECIPIENT")}})
        Next
        Dim total As Decimal = messages.Sum(Function(m) CDec(m("message_price")))
        If sending Then
            If total > balance Then Return Result(200, "INSUFFICIENT_CREDIT", "You have reached the end of your message credits.", Nothing)
            balance -= total
            sent.AddRange(messages.Where(Function(m) m("status").ToString = "SUCCESS"))
        End If
        Return Result(200, "SUCCESS", If(sending, "Messages queued for delivery.", "Here are some results."),
                      New With {.total_price = total.ToString("0.0000"), .total_count = messages.Count,
                                .queued_count = messages.Where(Function(m) m("status").ToString = "SUCCESS").Count, .messages = messages})
    End Function
End Module
