' Stand-in for the Xero API (api.xero.com) and sign-in (identity.xero.com) servers, answering on 127.0.0.1 only the
' endpoints 008 PeachReportService calls: it keeps what is put to it (ManualJournals, Invoices, CreditNotes, Payments,
' Contacts, Accounts) and lists it back, and issues tokens for the code and refresh-token grants.
' Usage: mono XeroServer.exe [port]   (default 8191; settings XeroApiUrl/XeroIdentityUrl point at it)
Imports System.IO
Imports System.Net
Imports System.Web.Script.Serialization

Module Program
    Private ReadOnly store As New Dictionary(Of String, List(Of Object))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly json As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}
    Private tokenNo As Integer

    Sub Main(args As String())
        Dim port As String = If(args.Length > 0, args(0), "8191")
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("Xero stand-in on http://127.0.0.1:" & port & "/")
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Try
                Answer(ctx)
            Catch ex As Exception
                Reply(ctx, 500, json.Serialize(New With {.Message = ex.Message}))
            End Try
        Loop
    End Sub

    Private Sub Reply(ctx As HttpListenerContext, status As Integer, body As String)
        Dim b As Byte() = Text.Encoding.UTF8.GetBytes(body)
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/json"
        ctx.Response.OutputStream.Write(b, 0, b.Length)
        ctx.Response.Close()
    End Sub

    Private Sub Answer(ctx As HttpListenerContext)
        Dim path As String = ctx.Request.Url.AbsolutePath.TrimEnd("/"c)
        Dim body As String = New StreamReader(ctx.Request.InputStream).ReadToEnd()
        If path.EndsWith("/connect/token") Then
            Dim form = Web.HttpUtility.ParseQueryString(body)
            If form("grant_type") = "authorization_code" AndAlso form("code") = "" Then Reply(ctx, 400, "{""error"":""invalid_grant""}") : Return
            If form("grant_type") = "refresh_token" AndAlso form("refresh_token") = "" Then Reply(ctx, 400, "{""error"":""invalid_grant""}") : Return
            tokenNo += 1
            Reply(ctx, 200, json.Serialize(New With {.access_token = "access" & tokenNo, .refresh_token = "refresh" & tokenNo, .expires_in = "1800", .token_type = "Bearer"}))
            Return
        End If
        ' Any header starting with Bearer passes and no xero-tenant-id is required, whereas Xero
        ' checks the token and needs that header.
        If Not (ctx.Request.Headers("Authorization") & "").StartsWith("Bearer ") Then Reply(ctx, 401, "{""Title"":""Unauthorized""}") : Return
        If path.EndsWith("/connections") Then
            Reply(ctx, 200, json.Serialize({New With {.tenantId = "00000000-0000-0000-0000-000000000001", .tenantType = "ORGANISATION", .tenantName = "Local Store"}}))
            Return
        End If
        Dim name As String = path.Substring(path.LastIndexOf("/"c) + 1)          ' ManualJournals, Invoices, Contacts ...
        If Not store.ContainsKey(name) Then store(name) = New List(Of Object)
        ' Posted items are stored as sent, with no ids added and no existing item updated, unlike
        ' Xero; a GET below returns the whole list, ignoring filters, paging and any id in the
        ' path.
        If ctx.Request.HttpMethod = "PUT" OrElse ctx.Request.HttpMethod = "POST" Then
            Dim posted = json.DeserializeObject(body)
            Dim items As IEnumerable(Of Object) = {posted}
            If TypeOf posted Is Dictionary(Of String, Object) Then
                For Each kv In CType(posted, Dictionary(Of String, Object))
                    If String.Equals(kv.Key, name, StringComparison.OrdinalIgnoreCase) AndAlso TypeOf kv.Value Is Object() Then items = CType(kv.Value, Object())
                Next
            End If
            store(name).AddRange(items)
            Reply(ctx, 200, json.Serialize(New Dictionary(Of String, Object) From {{"Status", "OK"}, {name, items}}))
        Else
            Reply(ctx, 200, json.Serialize(New Dictionary(Of String, Object) From {{"Status", "OK"}, {name, store(name)}}))
        End If
    End Sub
End Module
