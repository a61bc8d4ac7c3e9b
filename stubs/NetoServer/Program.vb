' Stand-in for a Neto store's API (POST /do/WS/NetoAPI, action in the NETOAPI_ACTION header), answering on 127.0.0.1
' the actions 008 PeachReportService calls: GetItem, GetOrder, GetCustomer, GetWarehouse, UpdateOrder, UpdateItem, and
' Add<Entity> to put records in. It keeps what it is sent: Get<Entity> lists the records whose fields match the Filter
' (a value or a list of values; DatePlacedFrom/To on DatePlaced), Update<Entity> sets the fields sent on the record of
' the same key (OrderID, SKU, Username, WarehouseID) or adds it.
' Usage: mono NetoServer.exe [port] [apikey]   (default 8193 neto_local; the setting NetoApiUrl points at it)
Imports System.IO
Imports System.Net
Imports System.Web.Script.Serialization

Module Program
    Private ReadOnly store As New Dictionary(Of String, List(Of Dictionary(Of String, Object)))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly keys As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"Order", "OrderID"}, {"Item", "SKU"}, {"Customer", "Username"}, {"Warehouse", "WarehouseID"}}
    Private ReadOnly json As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}
    Private apiKey As String = "neto_local"

    Sub Main(args As String())
        Dim port As String = If(args.Length > 0, args(0), "8193")
        If args.Length > 1 Then apiKey = args(1)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("Neto stand-in on http://127.0.0.1:" & port & "/do/WS/NetoAPI")
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim answer As Dictionary(Of String, Object)
            Try
                answer = Act(ctx.Request.Headers("NETOAPI_ACTION") & "", ctx.Request.Headers("NETOAPI_KEY") & "", New StreamReader(ctx.Request.InputStream).ReadToEnd())
            Catch ex As Exception
                answer = Fail(ex.Message)
            End Try
            Dim b As Byte() = Text.Encoding.UTF8.GetBytes(json.Serialize(answer))
            ctx.Response.ContentType = "application/json"
            ctx.Response.OutputStream.Write(b, 0, b.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Private Function Fail(msg As String) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {{"Ack", "Error"}, {"Messages", New With {.Error = {New With {.Message = msg, .SeverityLevel = "Error"}}}}}
    End Function

    Private Function Act(action As String, key As String, body As String) As Dictionary(Of String, Object)
        If key <> apiKey Then Return Fail("Invalid API Key")
        Dim verb As String = If(action.StartsWith("Get") OrElse action.StartsWith("Add"), action.Substring(0, 3), If(action.StartsWith("Update"), "Update", ""))
        Dim entity As String = action.Substring(verb.Length)
        If verb = "" OrElse Not keys.ContainsKey(entity) Then Return Fail("Invalid action " & action)
        If Not store.ContainsKey(entity) Then store(entity) = New List(Of Dictionary(Of String, Object))
        Dim rows = store(entity)
        Dim req = CType(json.DeserializeObject(body), Dictionary(Of String, Object))
        Dim result As New List(Of Dictionary(Of String, Object))
        If verb = "Get" Then
            Dim filter = CType(req("Filter"), Dictionary(Of String, Object))
            For Each r In rows
                If filter.All(Function(f) Matches(r, f.Key, f.Value)) Then result.Add(r)
            Next
        Else
            For Each o As Dictionary(Of String, Object) In CType(req(entity), Object())
                Dim id As String = o(keys(entity)) & ""
                Dim found = rows.FirstOrDefault(Function(r) String.Equals(r(keys(entity)) & "", id, StringComparison.OrdinalIgnoreCase))
                If found Is Nothing Then found = New Dictionary(Of String, Object) : rows.Add(found)
                For Each kv In o
                    found(kv.Key) = If(TypeOf kv.Value Is Object() AndAlso kv.Key.EndsWith("Status"), CType(kv.Value, Object())(0), kv.Value)
                Next
                result.Add(New Dictionary(Of String, Object) From {{keys(entity), id}})
            Next
        End If
        Return New Dictionary(Of String, Object) From {{entity, result}, {"Ack", "Success"}, {"CurrentTime", Now.ToString("yyyy-MM-dd HH:mm:ss")}}
    End Function

    ' Whether record r passes one Filter entry (selectors and paging pass all).
    Private Function Matches(r As Dictionary(Of String, Object), name As String, value As Object) As Boolean
        If name = "OutputSelector" OrElse name = "Page" OrElse name = "Limit" Then Return True
        If name = "DatePlacedFrom" Then Return CDate(r("DatePlaced")) >= CDate(value)
        If name = "DatePlacedTo" Then Return CDate(r("DatePlaced")) <= CDate(value)
        Dim wanted As Object() = If(TypeOf value Is Object(), CType(value, Object()), {value})
        Return r.ContainsKey(name) AndAlso wanted.Any(Function(w) String.Equals(w & "", r(name) & "", StringComparison.OrdinalIgnoreCase))
    End Function
End Module
