' Stand-in for a Shopify store's Admin API, answering on 127.0.0.1 the endpoints 008 PeachReportService calls: REST
' <resource>.json lists (orders, products, customers, locations, inventory_levels; filters ids, created_at_min/max,
' location_ids, inventory_item_ids; paged by limit with a Link rel="next" header), <resource>/count.json, and GraphQL
' tagsAdd on orders. It keeps what is posted to it (POST <resource>.json {"order": {...}} creates an order, PUT
' <resource>/<id>.json {"product": {...}} replaces the fields it names) and answers from it; tags added by tagsAdd are
' kept on the order.
' Usage: mono ShopifyServer.exe [port] [username] [password]   (default 8194 shop_user shop_pass; the store URL
' shopifyServerURL of a request is http://127.0.0.1:<port>/admin/api/2023-01; GraphQL takes the password as token)
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization

Module Program
    Private ReadOnly store As New Dictionary(Of String, List(Of Dictionary(Of String, Object)))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly json As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}
    Private user As String = "shop_user", pass As String = "shop_pass"
    Private lastId As Long = 1000

    Sub Main(args As String())
        Dim port As String = If(args.Length > 0, args(0), "8194")
        If args.Length > 2 Then user = args(1) : pass = args(2)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("Shopify stand-in on http://127.0.0.1:" & port & "/admin/api/2023-01")
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Try
                Answer(ctx)
            Catch ex As Exception
                Reply(ctx, 500, json.Serialize(New With {.errors = ex.Message}))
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

    Private Function List(name As String) As List(Of Dictionary(Of String, Object))
        If Not store.ContainsKey(name) Then store(name) = New List(Of Dictionary(Of String, Object))
        Return store(name)
    End Function

    ' The singular a resource's items are posted under: orders -> order, inventory_levels -> inventory_level.
    Private Function Singular(name As String) As String
        Return name.Substring(0, name.Length - 1)
    End Function

    Private Sub Answer(ctx As HttpListenerContext)
        Dim q = ctx.Request.QueryString
        Dim path As String = ctx.Request.Url.AbsolutePath
        Dim body As String = New StreamReader(ctx.Request.InputStream).ReadToEnd()
        If path.EndsWith("/graphql.json") Then
            If ctx.Request.Headers("X-Shopify-Access-Token") <> pass Then Reply(ctx, 401, "{""errors"":""[API] Invalid API key or access token (unrecognized login or wrong password)""}") : Return
            Reply(ctx, 200, json.Serialize(New With {.data = GraphQL(CType(json.DeserializeObject(body), Dictionary(Of String, Object))("query").ToString)}))
            Return
        End If
        If ctx.Request.Headers("Authorization") <> "Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(user & ":" & pass)) Then
            Reply(ctx, 401, "{""errors"":""[API] Invalid API key or access token (unrecognized login or wrong password)""}")
            Return
        End If
        Dim u As Match = Regex.Match(path, "/(\w+)/(\d+)\.json$")
        If ctx.Request.HttpMethod = "PUT" AndAlso u.Success Then
            Dim found = List(u.Groups(1).Value).FirstOrDefault(Function(o) o("id").ToString = u.Groups(2).Value)
            If found Is Nothing Then Reply(ctx, 404, "{""errors"":""Not Found""}") : Return
            For Each kv In CType(CType(json.DeserializeObject(body), Dictionary(Of String, Object))(Singular(u.Groups(1).Value)), Dictionary(Of String, Object))
                If kv.Key <> "id" Then found(kv.Key) = kv.Value
            Next
            Reply(ctx, 200, json.Serialize(New Dictionary(Of String, Object) From {{Singular(u.Groups(1).Value), found}}))
            Return
        End If
        Dim m As Match = Regex.Match(path, "/(\w+)(/count)?\.json$")
        If Not m.Success Then Reply(ctx, 404, "{""errors"":""Not Found""}") : Return
        Dim name As String = m.Groups(1).Value
        If ctx.Request.HttpMethod = "POST" Then
            Dim o = CType(CType(json.DeserializeObject(body), Dictionary(Of String, Object))(Singular(name)), Dictionary(Of String, Object))
            lastId += 1
            o("id") = lastId
            ' created_at is the server's local time in sortable form with no offset, whereas
            ' Shopify gives its times with a UTC offset.
            If Not o.ContainsKey("created_at") Then o("created_at") = Now.ToString("s")
            If Not o.ContainsKey("tags") Then o("tags") = ""
            List(name).Add(o)
            Reply(ctx, 201, json.Serialize(New Dictionary(Of String, Object) From {{Singular(name), o}}))
            Return
        End If
        Dim rows As IEnumerable(Of Dictionary(Of String, Object)) = List(name)
        For Each f In {"ids:id", "location_ids:location_id", "inventory_item_ids:inventory_item_id"}
            Dim arg As String = q(f.Split(":"c)(0)), fld As String = f.Split(":"c)(1)
            If arg > "" Then rows = rows.Where(Function(o) arg.Split(","c).Contains(o(fld) & ""))
        Next
        If q("created_at_min") > "" Then rows = rows.Where(Function(o) CDate(o("created_at")) >= CDate(q("created_at_min")))
        If q("created_at_max") > "" Then rows = rows.Where(Function(o) CDate(o("created_at")) <= CDate(q("created_at_max")))
        If m.Groups(2).Success Then Reply(ctx, 200, json.Serialize(New With {.count = rows.Count})) : Return
        ' limit is used as given, with no cap at 250 as Shopify applies.
        Dim limit As Integer = If(q("limit") > "", CInt(q("limit")), 50)
        ' page_info is a plain row offset here, where Shopify's is an opaque cursor:
        ' limit=50&page_info=50 returns rows 51 to 100 of the filtered list.
        Dim from As Integer = If(q("page_info") > "", CInt(q("page_info")), 0)
        Dim page = rows.Skip(from).Take(limit).ToArray
        If from + limit < rows.Count Then
            ' Only a rel="next" link is sent, never the rel="previous" link Shopify adds after the
            ' first page.
            ctx.Response.AddHeader("Link", "<" & ctx.Request.Url.GetLeftPart(UriPartial.Path) & "?limit=" & limit & "&page_info=" & (from + limit) & ">; rel=""next""")
        End If
        Reply(ctx, 200, json.Serialize(New Dictionary(Of String, Object) From {{name, page}}))
    End Sub

    ' Answers a mutation of aliased tagsAdd(id: "gid://shopify/Order/N", tags: "a, b") calls.
    Private Function GraphQL(query As String) As Dictionary(Of String, Object)
        Dim data As New Dictionary(Of String, Object)
        For Each m As Match In Regex.Matches(query, "(\w+)\s*:\s*tagsAdd\(id:\s*""gid://shopify/(\w+)/(\d+)""\s*,\s*tags:\s*""([^""]*)""\)")
            Dim found = List(m.Groups(2).Value.ToLower & "s").FirstOrDefault(Function(o) o("id").ToString = m.Groups(3).Value)
            If found Is Nothing Then
                data(m.Groups(1).Value) = New With {.node = CType(Nothing, Object), .userErrors = {New With {.field = {"id"}, .message = "Resource not found"}}}
                Continue For
            End If
            Dim tags As New List(Of String)(CStr(found("tags") & "").Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(t) t.Trim))
            For Each t In m.Groups(4).Value.Split(","c).Select(Function(x) x.Trim).Where(Function(x) x > "")
                If Not tags.Contains(t) Then tags.Add(t)
            Next
            found("tags") = String.Join(", ", tags)
            data(m.Groups(1).Value) = New With {.node = New With {.id = "gid://shopify/" & m.Groups(2).Value & "/" & m.Groups(3).Value}, .userErrors = New Object() {}}
        Next
        Return data
    End Function
End Module
