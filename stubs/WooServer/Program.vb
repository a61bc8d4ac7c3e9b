' Stand-in for a WooCommerce store's REST API (wc/v3), answering on 127.0.0.1 the endpoints 008 PeachReportService calls
' (system_status, orders, customers, products, orders/batch). It keeps what is posted to it (orders, customers and
' products are created with POST /<resource>) and answers from it: lists filtered by include/sku/status/after/before and
' paged by page/per_page; a batch update sets the status and meta_data of the orders it names.
' Usage: mono WooServer.exe [port] [consumer_key] [consumer_secret]   (default 8192 ck_local cs_local; the store URL
' wooServerURL of a request is http://127.0.0.1:<port>/wp-json/wc/v3)
Imports System.IO
Imports System.Net
Imports System.Web.Script.Serialization

Module Program
    Private ReadOnly store As New Dictionary(Of String, List(Of Dictionary(Of String, Object)))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly json As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}
    Private key As String = "ck_local", secret As String = "cs_local"
    Private lastId As Integer = 100

    Sub Main(args As String())
        Dim port As String = If(args.Length > 0, args(0), "8192")
        If args.Length > 2 Then key = args(1) : secret = args(2)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("WooCommerce stand-in on http://127.0.0.1:" & port & "/wp-json/wc/v3")
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Try
                Answer(ctx)
            Catch ex As Exception
                Reply(ctx, 500, json.Serialize(New With {.code = "internal_error", .message = ex.Message}))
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
        ' Any path name gets an empty list here, while WooCommerce answers an unknown route with
        ' 404 rest_no_route.
        If Not store.ContainsKey(name) Then store(name) = New List(Of Dictionary(Of String, Object))
        Return store(name)
    End Function

    Private Sub Answer(ctx As HttpListenerContext)
        Dim q = ctx.Request.QueryString
        ' Keys are checked only as query parameters over plain HTTP, with no signature; real
        ' WooCommerce takes them that way only over HTTPS and also accepts Basic authentication,
        ' which this stub ignores.
        If q("consumer_key") <> key OrElse q("consumer_secret") <> secret Then
            Reply(ctx, 401, json.Serialize(New With {.code = "woocommerce_rest_authentication_error", .message = "Invalid signature - provided signature does not match."}))
            Return
        End If
        Dim parts As String() = ctx.Request.Url.AbsolutePath.Trim("/"c).Split("/"c)
        Dim body As String = New StreamReader(ctx.Request.InputStream).ReadToEnd()
        Dim last As String = parts(parts.Length - 1)
        If last = "system_status" Then
            Reply(ctx, 200, json.Serialize(New With {.environment = New With {.home_url = "http://127.0.0.1/", .version = "local"}}))
        ElseIf last = "batch" Then
            Dim batch = CType(json.DeserializeObject(body), Dictionary(Of String, Object))
            Dim items = List(parts(parts.Length - 2))
            Dim res As New Dictionary(Of String, Object)
            If batch.ContainsKey("create") Then res("create") = CType(batch("create"), Object()).Select(Function(o) Create(items, CType(o, Dictionary(Of String, Object)))).ToArray
            If batch.ContainsKey("update") Then res("update") = CType(batch("update"), Object()).Select(Function(o) Update(items, CType(o, Dictionary(Of String, Object)))).ToArray
            Reply(ctx, 200, json.Serialize(res))
        ElseIf ctx.Request.HttpMethod = "POST" AndAlso IsNumeric(last) Then
            ' Only POST to /<resource>/<id> updates here; WooCommerce also updates on PUT and
            ' PATCH, which this stub sends to the read branch below, answering with the item
            ' unchanged.
            Reply(ctx, 200, json.Serialize(Update(List(parts(parts.Length - 2)), New Dictionary(Of String, Object)(CType(json.DeserializeObject(body), Dictionary(Of String, Object))) From {{"id", last}})))
        ElseIf ctx.Request.HttpMethod = "POST" Then
            Reply(ctx, 201, json.Serialize(Create(List(last), CType(json.DeserializeObject(body), Dictionary(Of String, Object)))))
        ElseIf IsNumeric(last) Then
            Dim found = List(parts(parts.Length - 2)).FirstOrDefault(Function(o) o("id").ToString = last)
            If found Is Nothing Then Reply(ctx, 404, json.Serialize(New With {.code = "woocommerce_rest_invalid_id", .message = "Invalid ID."})) Else Reply(ctx, 200, json.Serialize(found))
        Else
            Dim rows As IEnumerable(Of Dictionary(Of String, Object)) = List(last)
            If q("include") > "" Then
                Dim ids = q("include").Split(","c)
                rows = rows.Where(Function(o) ids.Contains(o("id").ToString))
            End If
            If q("sku") > "" Then rows = rows.Where(Function(o) String.Equals(o("sku") & "", q("sku"), StringComparison.OrdinalIgnoreCase))
            If q("status") > "" AndAlso q("status") <> "any" Then rows = rows.Where(Function(o) String.Equals(o("status") & "", q("status"), StringComparison.OrdinalIgnoreCase))
            If q("after") > "" Then rows = rows.Where(Function(o) CDate(o("date_created")) > CDate(q("after")))
            If q("before") > "" Then rows = rows.Where(Function(o) CDate(o("date_created")) < CDate(q("before")))
            ' Without order=desc, rows come in creation order and orderby is ignored, whereas
            ' WooCommerce lists newest first by default.
            If q("order") = "desc" Then rows = rows.Reverse()
            ' WooCommerce rejects per_page above 100; this stub accepts any size.
            Dim perPage As Integer = If(q("per_page") > "", CInt(q("per_page")), 10)
            Dim page As Integer = If(q("page") > "", CInt(q("page")), 1)
            ' No X-WP-Total or X-WP-TotalPages headers are sent, unlike WooCommerce, so callers
            ' cannot learn the page count from them.
            Reply(ctx, 200, json.Serialize(rows.Skip((page - 1) * perPage).Take(perPage).ToArray))
        End If
    End Sub

    Private Function Create(items As List(Of Dictionary(Of String, Object)), o As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        lastId += 1
        o("id") = lastId
        If Not o.ContainsKey("date_created") Then o("date_created") = Now.ToString("s")
        If Not o.ContainsKey("status") Then o("status") = "pending"
        If Not o.ContainsKey("meta_data") Then o("meta_data") = New Object() {}
        ' Like the store, an order carries every address and line field ("" when not given) and ids on its lines.
        If items Is List("customers") Then
            o("billing") = Complete(o, "billing", "first_name,last_name,company,address_1,address_2,city,state,postcode,country,email,phone")
            o("shipping") = Complete(o, "shipping", "first_name,last_name,company,address_1,address_2,city,state,postcode,country,phone")
        End If
        If items Is List("orders") Then
            o("billing") = Complete(o, "billing", "first_name,last_name,company,address_1,address_2,city,state,postcode,country,email,phone")
            o("shipping") = Complete(o, "shipping", "first_name,last_name,company,address_1,address_2,city,state,postcode,country,phone")
            Dim lines As Object() = If(o.ContainsKey("line_items"), CType(o("line_items"), Object()), New Object() {})
            o("line_items") = lines.Select(Function(l) Complete(New Dictionary(Of String, Object) From {{"l", l}}, "l", "id,name,product_id,variation_id,quantity,tax_class,subtotal,subtotal_tax,total,total_tax,sku,price")).ToArray
            For Each l As Dictionary(Of String, Object) In CType(o("line_items"), Object())
                lastId += 1 : l("id") = lastId
            Next
        End If
        items.Add(o)
        Return o
    End Function

    Private Function Complete(o As Dictionary(Of String, Object), name As String, fields As String) As Dictionary(Of String, Object)
        Dim d As Dictionary(Of String, Object) = If(o.ContainsKey(name), CType(o(name), Dictionary(Of String, Object)), New Dictionary(Of String, Object))
        For Each f In fields.Split(","c)
            If Not d.ContainsKey(f) OrElse d(f) Is Nothing Then d(f) = ""
        Next
        Return d
    End Function

    ' Sets the fields sent on the item with the same id; meta_data entries replace those of the same key.
    Private Function Update(items As List(Of Dictionary(Of String, Object)), o As Dictionary(Of String, Object)) As Object
        Dim found = items.FirstOrDefault(Function(i) i("id").ToString = o("id").ToString)
        If found Is Nothing Then Return New With {.id = o("id"), .[error] = New With {.code = "woocommerce_rest_shop_order_invalid_id", .message = "Invalid ID."}}
        For Each kv In o
            If kv.Key = "meta_data" Then
                Dim meta = CType(found("meta_data"), Object()).Cast(Of Dictionary(Of String, Object)).ToList
                For Each m As Dictionary(Of String, Object) In CType(kv.Value, Object())
                    meta.RemoveAll(Function(x) x("key") & "" = m("key") & "")
                    lastId += 1 : m("id") = lastId
                    meta.Add(m)
                Next
                found("meta_data") = meta.ToArray
            ElseIf kv.Key <> "id" Then
                found(kv.Key) = kv.Value
            End If
        Next
        Return found
    End Function
End Module
