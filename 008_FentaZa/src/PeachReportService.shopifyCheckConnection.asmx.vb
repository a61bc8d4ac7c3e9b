' Works with a Shopify store's REST and GraphQL APIs: checks the connection, exports products to a
' pipe-delimited CSV, and reads locations, inventory levels, products, orders and customers, then
' tags processed orders. Each request is built from the SerializableGenRequest settings by
' shopifyConstructRequest or shopifyConstructGraphQLRequest and sent through callShopifyApi, which
' logs failures and retries once on 429 or 503. List reads follow the link that
' parseLinkhttpHeader takes from the Link response header, and long ID lists are split into
' batches of 50. Results come back as strings: raw JSON, text from NetObj.CreateDXFromDataTable,
' "Success", or "!" errors. Several methods throw "!" exceptions instead, so callers must handle
' both.
Option Compare Text

Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports System.Data
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Math
Imports PeachOnlineServer
Imports PeachOnlineServer.NetworkingForWS
Imports PeachOnlineServer.OLS


Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

#Region "Shopify_V4"

#Region "Shopify_V4 Products Orders Customers Pictures"

    ''' <summary>
    ''' A cheap authenticated call against orders/count.json. Success returns the raw JSON body; an
    ''' HTTP failure returns "!Failed to connect" with the reason phrase. Exceptions come back as
    ''' strings, and a prefix is added only when the message does not already start with "!".
    ''' </summary>
    Private Async Function shopifyCheckConnection(serfrq As Models.SerializableGenRequest) As Task(Of String)
        Try
            Dim req As HttpRequestMessage = shopifyConstructRequest(serfrq, HttpMethod.Get, serfrq.shopifyServerURL & "/orders/count.json", Nothing, Nothing)
            Dim resp As HttpResponseMessage = Await callShopifyApi(serfrq, req)

            If Not resp.IsSuccessStatusCode Then
                Dim errString As String = Await resp.Content.ReadAsStringAsync
                Return "!Failed to connect : " & resp.ReasonPhrase
            Else
                Dim respString As String = Await resp.Content.ReadAsStringAsync
                Return respString
            End If
        Catch ex As Exception
            Dim errString As String = ex.Message
            If Not errString.StartsWith("!") Then errString = "!shopifyCheckConnection  " & errString
            Return errString
        End Try
    End Function

    ''' <summary>
    ''' Besides returning the product-count JSON, this call starts a new export. Any existing CSV is
    ''' renamed with a timestamp prefix (day, short month, two-digit year, then hours, minutes,
    ''' seconds), and a fresh file holding only the "ID|Title|SKU" header is written. It must
    ''' therefore run before the shopifyExportProducts pages.
    ''' </summary>
    Private Async Function shopifyGetProductCount(serfrq As Models.SerializableGenRequest) As Task(Of String)
        Try
            Dim req As HttpRequestMessage = shopifyConstructRequest(serfrq, HttpMethod.Get, serfrq.shopifyServerURL & "/products/count.json", Nothing, Nothing)
            Dim resp As HttpResponseMessage = Await callShopifyApi(serfrq, req)

            If Not resp.IsSuccessStatusCode Then
                Dim errString As String = Await resp.Content.ReadAsStringAsync
                Return "!" & resp.StatusCode & " : " & resp.ReasonPhrase
            Else
                Dim csvFullPath As String = csvPathInBase(serfrq.csvFile)
                Dim backupPath As String = csvPathInBase(Now.ToString("ddMMMyy-HHmmss") & "_" & serfrq.csvFile)
                If File.Exists(csvFullPath) Then
                    File.Move(csvFullPath, backupPath)
                End If
                Dim headerString As String = "ID|Title|SKU"
                File.WriteAllText(csvFullPath, headerString & Environment.NewLine)

                Dim countString As String = Await resp.Content.ReadAsStringAsync
                Return countString
            End If
        Catch ex As Exception
            Dim errString As String = ex.Message
            If Not errString.StartsWith("!") Then errString = "!shopifyGetProductCount : " & errString
            Return errString
        End Try
    End Function

    ''' <summary>
    ''' Exports one page per call. serfrq.nextLink, after GenRpt.alphaX, is the page URL from the
    ''' previous call's result; when it is empty, the first page of up to 250 products is requested.
    ''' Returns "Success~" plus the next link, which is empty after the last page, so the caller
    ''' loops until then. There is no Try, so errors propagate to the caller.
    ''' </summary>
    Private Async Function shopifyExportProducts(serfrq As Models.SerializableGenRequest) As Task(Of String)
        Dim prodList As New List(Of Models.ShopifyProduct)
        Dim csvFullPath As String = csvPathInBase(serfrq.csvFile)
        Dim nextLink As String = GenRpt.alphaX(serfrq.nextLink)

        Dim req As HttpRequestMessage = Nothing
        If nextLink > "" Then
            req = shopifyConstructRequest(serfrq, HttpMethod.Get, nextLink, Nothing, Nothing)
        Else
            Dim pars As New Dictionary(Of String, String)
            pars.Add("limit", 250)
            req = shopifyConstructRequest(serfrq, HttpMethod.Get, serfrq.shopifyServerURL & "/products.json", pars, Nothing)
        End If

        Dim resp As HttpResponseMessage = Await callShopifyApi(serfrq, req)
        Dim jsonResp As String = Await resp.Content.ReadAsStringAsync
        If Not resp.IsSuccessStatusCode Then
            Throw New Exception("!shopifyGetProducts : " & resp.ReasonPhrase)
        End If

        Dim prodResp As Models.ShopifyProductResponse = DeserializeDC(Of Models.ShopifyProductResponse)(jsonResp)
        Dim pageProdList As List(Of Models.ShopifyProduct) = prodResp.products

        For Each prod As Models.ShopifyProduct In pageProdList
            Dim prodId As String = ""
            Dim prodTitle As String = ""
            Dim prodSku As String = ""
            prodId = prod.id
            prodTitle = prod.title
            ' The SKU comes from the first variant only, and a product without variants gets an
            ' empty SKU column.
            If prod.variants.Count > 0 Then
                Dim firstVariant = prod.variants(0)
                prodSku = firstVariant.sku
            End If
            Dim csvLine As String = prodId & "|" & prodTitle & "|" & prodSku
            ' Each line is appended through writeToCSV to the file that shopifyGetProductCount
            ' prepared.
            writeToCSV(csvLine, csvFullPath)
        Next

        Dim respHeaders As HttpResponseHeaders = resp.Headers
        Dim newLink As String = ""
        If respHeaders.Contains("Link") Then
            Dim linkValues As IEnumerable(Of String) = resp.Headers.GetValues("Link")
            If linkValues.Count > 0 Then
                ' Only the first Link header value is parsed.
                newLink = parseLinkhttpHeader(linkValues.ElementAtOrDefault(0))
            End If
        End If

        Dim resultString As String = "Success~" & newLink
        Return resultString
    End Function

#End Region

#Region "Shopify Inventory locations"

    ''' <summary>
    ''' The locations JSON is flattened into a DataTable by shopifyCreateDataTableFromJSON and then
    ''' turned into text by CreateDXFromDataTable.
    ''' </summary>
    Private Async Function shopifyGetLocations(serfrq As Models.SerializableGenRequest) As Task(Of String)
        Try
            Dim req As HttpRequestMessage = shopifyConstructRequest(serfrq, HttpMethod.Get, serfrq.shopifyServerURL & "/locations.json", Nothing, Nothing)
            Dim resp As HttpResponseMessage = Await callShopifyApi(serfrq, req)

            If Not resp.IsSuccessStatusCode Then
                Dim errString As String = Await resp.Content.ReadAsStringAsync
                Return "!Failed getting shopify locations  " & resp.ReasonPhrase
            Else
                Dim jsonString As String = Await resp.Content.ReadAsStringAsync
                Dim tempTable As DataTable = shopifyCreateDataTableFromJSON(jsonString)
                Dim csvs As String = NetObj.CreateDXFromDataTable(tempTable, 0)
                Return csvs
            End If
        Catch ex As Exception
            Dim errString As String = ex.Message
            If Not errString.StartsWith("!") Then errString = "!shopifyGetLocations  " & errString
            Return errString
        End Try
    End Function

    ''' <summary>
    ''' One request covers every item ID at a single location, comma-joined. Only this one response
    ''' is read, and no Link header is followed. A failure throws a "!" exception rather than
    ''' returning a string.
    ''' </summary>
    Private Async Function shopifyGetInventoryLevels(serfrq As Models.SerializableGenRequest, itemIdList As List(Of String), locationId As String) As Task(Of Models.ShopifyInventoryLevelResult)
        Dim pars As New Dictionary(Of String, String)
        pars.Add("location_ids", locationId)
        pars.Add("inventory_item_ids", Join(itemIdList.ToArray, ","))
        Dim req As HttpRequestMessage = shopifyConstructRequest(serfrq, HttpMethod.Get, serfrq.shopifyServerURL & "/inventory_levels.json", pars, Nothing)
        Dim resp As HttpResponseMessage = Await callShopifyApi(serfrq, req)

        If Not resp.IsSuccessStatusCode Then
            Dim errString As String = Await resp.Content.ReadAsStringAsync
            Throw New Exception("!Failed getting shopify inventoryLevels  " & resp.ReasonPhrase)
        Else
            Dim jsonString As String = Await resp.Content.ReadAsStringAsync
            Dim levelResult As Models.ShopifyInventoryLevelResult = Deserialize(Of Models.ShopifyInventoryLevelResult)(jsonString)
            Return levelResult
        End If
    End Function

#End Region

#Region "Shopify Orders Customers and Products functions"

    ''' <summary>
    ''' Returns the products for the given IDs, following pages within each batch. tempIDList is the
    ''' caller's own list, so batching empties prodIDList as batches are taken.
    ''' </summary>
    Private Async Function shopifyGetProducts(serfrq As Models.SerializableGenRequest, prodIDList As List(Of String)) As Task(Of List(Of Models.ShopifyProduct))
        Dim prodList As New List(Of Models.ShopifyProduct)
        Dim prodIDstring As String = Join(prodIDList.ToArray, ",")
        If prodIDstring Is Nothing Then Return prodList

        Dim idList As New List(Of String)
        ' Batching starts only when the joined IDs exceed 500 characters. For example, 120 long
        ' IDs become batches of 50, 50 and 20; shorter lists go out as one request.
        If prodIDstring.Length > 500 Then
            Dim tempIDList As List(Of String) = prodIDList
            Do While tempIDList.Count > 0
                Dim tempCount As Integer = 50
                If tempIDList.Count < 50 Then tempCount = tempIDList.Count
                idList.Add(Join(tempIDList.Take(tempCount).ToArray, ","))
                tempIDList.RemoveRange(0, tempCount)
            Loop
        Else
            idList.Add(prodIDstring)
        End If

        ' The outer loop takes one batch at a time, and the inner loop follows its pages. Paging
        ' stops on an empty page, a missing Link header, or an empty parsed link.
        Do Until idList.Count = 0
            Dim noMorePages As Boolean = False
            Dim nextLink As String = ""

            Do Until noMorePages
                Dim pageProdList As New List(Of Models.ShopifyProduct)
                Dim req As HttpRequestMessage
                Dim resp As HttpResponseMessage
                Dim jsonResp As String

                If nextLink > "" Then
                    ' Later pages are requested from the link alone, without the ids or limit
                    ' parameters.
                    req = shopifyConstructRequest(serfrq, HttpMethod.Get, nextLink, Nothing, Nothing)
                    resp = Await callShopifyApi(serfrq, req)
                    If Not resp.IsSuccessStatusCode Then
                        Throw New Exception("!shopifyGetProducts : " & resp.ReasonPhrase)
                    End If
                    jsonResp = Await resp.Content.ReadAsStringAsync
                    pageProdList = DeserializeDC(Of Models.ShopifyProductResponse)(jsonResp).products
                    If pageProdList.Count = 0 Then noMorePages = True
                Else
                    Dim idString As String = idList(0)
                    Dim pars As New Dictionary(Of String, String)
                    pars.Add("ids", idString)
                    pars.Add("limit", 250)
                    req = shopifyConstructRequest(serfrq, HttpMethod.Get, serfrq.shopifyServerURL & "/products.json", pars, Nothing)
                    resp = Await callShopifyApi(serfrq, req)
                    If Not resp.IsSuccessStatusCode Then
                        Throw New Exception("!shopifyGetProducts : " & resp.ReasonPhrase)
                    End If
                    jsonResp = Await resp.Content.ReadAsStringAsync
                    Dim prodResp As Models.ShopifyProductResponse = DeserializeDC(Of Models.ShopifyProductResponse)(jsonResp)
                    pageProdList = prodResp.products
                    If pageProdList.Count = 0 Then noMorePages = True
                End If

                Dim respHeaders As HttpResponseHeaders = resp.Headers
                If respHeaders.Contains("Link") Then
                    Dim linkValues As IEnumerable(Of String) = resp.Headers.GetValues("Link")
                    If linkValues.Count > 0 Then
                        nextLink = parseLinkhttpHeader(linkValues.ElementAtOrDefault(0))
                        If nextLink = "" Then noMorePages = True
                    Else
                        noMorePages = True
                    End If
                Else
                    noMorePages = True
                End If

                ' Every fetched page is added, including an empty final page.
                prodList.AddRange(pageProdList)
            Loop

            idList.RemoveAt(0)
        Loop

        Return prodList
    End Function

    ''' <summary>
    ''' Collects all orders in the optional date range, skipping those already tagged with
    ''' serfrq.orderStatus, and returns them as CreateDXFromDataTable text. A first-page HTTP
    ''' failure returns a "!" string, while later failures throw; the Catch turns both into returned
    ''' strings.
    ''' </summary>
    Private Async Function shopifyGetOrders(serfrq As Models.SerializableGenRequest) As Task(Of String)
        Try
            Dim shopifyOrders As New List(Of Models.ShopifyOrder)
            Dim noMoreOrders As Boolean = False
            Dim nextLink As String = ""

            Do Until noMoreOrders
                Dim pars As New Dictionary(Of String, String)
                Dim pageOrders As New List(Of Models.ShopifyOrder)
                Dim req As HttpRequestMessage
                Dim resp As HttpResponseMessage
                Dim jsonString As String

                If nextLink > "" Then
                    req = shopifyConstructRequest(serfrq, HttpMethod.Get, nextLink, Nothing, Nothing)
                    resp = Await callShopifyApi(serfrq, req)
                    If Not resp.IsSuccessStatusCode Then
                        Dim errString As String = Await resp.Content.ReadAsStringAsync
                        Throw New Exception("!shopifyGetOrders : " & resp.ReasonPhrase)
                    Else
                        jsonString = Await resp.Content.ReadAsStringAsync
                        Dim orderResp As Models.ShopifyOrderResponse = DeserializeDC(Of Models.ShopifyOrderResponse)(jsonString)
                        pageOrders = orderResp.orders
                        If pageOrders.Count = 0 Then noMoreOrders = True
                    End If
                Else
                    If xTrim(serfrq.fromDate) > "" Then pars.Add("created_at_min", CDate(serfrq.fromDate).ToString("u"))
                    ' One day is added to toDate so that orders created during that day fall under
                    ' the max bound. Both bounds use the "u" universal sortable format.
                    If xTrim(serfrq.toDate) > "" Then pars.Add("created_at_max", CDate(serfrq.toDate).AddDays(1).ToString("u"))
                    pars.Add("limit", 250)
                    req = shopifyConstructRequest(serfrq, HttpMethod.Get, serfrq.shopifyServerURL & "/orders.json", pars, Nothing)
                    resp = Await callShopifyApi(serfrq, req)
                    If Not resp.IsSuccessStatusCode Then
                        Dim errString As String = Await resp.Content.ReadAsStringAsync
                        Return "!Failed getting Shopify Orders : " & resp.ReasonPhrase
                    Else
                        jsonString = Await resp.Content.ReadAsStringAsync
                        Dim orderResp As Models.ShopifyOrderResponse = DeserializeDC(Of Models.ShopifyOrderResponse)(jsonString)
                        pageOrders = orderResp.orders
                        If pageOrders.Count = 0 Then noMoreOrders = True
                    End If
                End If

                Dim respHeaders As HttpResponseHeaders = resp.Headers
                If respHeaders.Contains("Link") Then
                    Dim linkValues As IEnumerable(Of String) = resp.Headers.GetValues("Link")
                    If linkValues.Count > 0 Then
                        nextLink = parseLinkhttpHeader(linkValues.ElementAtOrDefault(0))
                        If nextLink = "" Then noMoreOrders = True
                    Else
                        noMoreOrders = True
                    End If
                Else
                    noMoreOrders = True
                End If

                'skip orders that already carry the status tag
                Dim filteredOrders As New List(Of Models.ShopifyOrder)
                For Each order As Models.ShopifyOrder In pageOrders
                    ' Tags are lowercased, split on commas and trimmed, and an order is dropped
                    ' when they contain orderStatus. Split always yields at least one element, so
                    ' an order with no tags gives one empty tag and is dropped only if orderStatus
                    ' is empty.
                    Dim tagList As List(Of String) = Split(LCase(order.ordertags), ",").ToList
                    If tagList.Count > 0 Then
                        Dim trimmedTags As New List(Of String)
                        For Each tag As String In tagList
                            trimmedTags.Add(xTrim(tag))
                        Next
                        If Not trimmedTags.Contains(LCase(xTrim(serfrq.orderStatus))) Then
                            filteredOrders.Add(order)
                        End If
                    End If
                Next

                shopifyOrders.AddRange(filteredOrders)
            Loop

            For Each order As Models.ShopifyOrder In shopifyOrders
                For Each itm In order.orderlineitems
                    ' Lines whose SKU is empty or Nothing get shopifyMiscPart, so every line
                    ' carries a part code.
                    If itm.linesku = "" Then itm.linesku = serfrq.shopifyMiscPart
                Next
            Next

            ' The order array is wrapped under an "Orders" key before it is flattened to a table.
            Dim ordersJson As String = "{""Orders"":" & (New System.Web.Script.Serialization.JavaScriptSerializer).Serialize(shopifyOrders.ToArray) & "}"
            Dim tempTable As DataTable = shopifyCreateDataTableFromJSON(ordersJson)
            Dim csvs As String = NetObj.CreateDXFromDataTable(tempTable, 0)
            Return csvs
        Catch ex As Exception
            Dim errString As String = ex.Message
            If Not errString.StartsWith("!") Then errString = "!shopifyGetOrders : " & errString
            Return errString
        End Try
    End Function

    ''' <summary>
    ''' orderList holds comma-separated "orderId_suffix" entries, and each order is tagged with
    ''' orderStatus plus its suffix. Lists longer than 750 characters are split into batches of 50.
    ''' Each batch is sent as one GraphQL mutation made of aliased tagsAdd calls req0, req1 and so
    ''' on.
    ''' </summary>
    Private Async Function shopifyTagOrders(serfrq As Models.SerializableGenRequest) As Task(Of String)
        Dim batchList As New List(Of String)
        Dim orderString As String = serfrq.orderList
        If orderString.Length > 750 Then
            Dim tempOrderList As List(Of String) = Split(serfrq.orderList, ",").ToList
            Do While tempOrderList.Count > 0
                Dim tempCount As Integer = 50
                If tempOrderList.Count < 50 Then tempCount = tempOrderList.Count
                batchList.Add(Join(tempOrderList.Take(tempCount).ToArray, ","))
                tempOrderList.RemoveRange(0, tempCount)
            Loop
        Else
            batchList.Add(orderString)
        End If

        Do Until batchList.Count = 0
            Dim batchOrders As List(Of String) = Split(batchList(0), ",").ToList
            Dim sb As New StringBuilder
            ' escQuote is a backslash and a quote, so the GraphQL string quotes survive inside the
            ' JSON "query" value.
            Dim escQuote As String = "\"""
            sb.Append("{""query"":""mutation { ")
            For i As Integer = 0 To batchOrders.Count - 1
                Dim orderId As String = Split(batchOrders(i), "_")(0)
                Dim orderSI As String = Split(batchOrders(i), "_")(1)
                sb.Append("req" & i & ": tagsAdd(id: " & escQuote & "gid://shopify/Order/" & orderId & escQuote & ", tags: " & escQuote & serfrq.orderStatus & ", " & orderSI & escQuote & ") ")
                sb.Append("{ ")
                sb.Append("node { id } ")
                sb.Append("userErrors { field message } ")
                sb.Append("} ")
            Next
            sb.Append("}"" }")

            Dim req As HttpRequestMessage = shopifyConstructGraphQLRequest(serfrq, sb.ToString)
            Dim resp As HttpResponseMessage = Await callShopifyApi(serfrq, req)
            Dim respString As String = ""
            If Not resp.IsSuccessStatusCode Then
                respString = Await resp.Content.ReadAsStringAsync
                Throw New Exception("!shopifyTagOrders : " & resp.StatusCode & " - " & resp.ReasonPhrase)
            Else
                ' Success is judged by the HTTP status alone; the userErrors requested in the
                ' mutation are not examined.
                respString = Await resp.Content.ReadAsStringAsync
            End If

            batchList.RemoveAt(0)
        Loop

        Return "Success"
    End Function

    ''' <summary>
    ''' usernameList is "|"-separated and is converted to a comma list of customer IDs. Batching and
    ''' paging work as in shopifyGetProducts, and with no Try here, errors propagate to the caller.
    ''' </summary>
    Private Async Function shopifyGetCustomers(serfrq As Models.SerializableGenRequest) As Task(Of String)
        Dim custList As New List(Of Models.ShopifyCustomer)
        Dim custIDstring As String = Join(Split(serfrq.usernameList, "|").ToArray, ",")
        Dim custIDList As List(Of String) = Split(custIDstring, ",").ToList

        Dim idList As New List(Of String)
        If custIDstring.Length > 500 Then
            Dim tempIDList As List(Of String) = custIDList
            Do While tempIDList.Count > 0
                Dim tempCount As Integer = 50
                If tempIDList.Count < 50 Then tempCount = tempIDList.Count
                idList.Add(Join(tempIDList.Take(tempCount).ToArray, ","))
                tempIDList.RemoveRange(0, tempCount)
            Loop
        Else
            idList.Add(custIDstring)
        End If

        Do Until idList.Count = 0
            Dim noMorePages As Boolean = False
            Dim nextLink As String = ""

            Do Until noMorePages
                Dim pageCustList As New List(Of Models.ShopifyCustomer)
                Dim req As HttpRequestMessage
                Dim resp As HttpResponseMessage
                Dim jsonResp As String

                If nextLink > "" Then
                    req = shopifyConstructRequest(serfrq, HttpMethod.Get, nextLink, Nothing, Nothing)
                    resp = Await callShopifyApi(serfrq, req)
                    If Not resp.IsSuccessStatusCode Then
                        Throw New Exception("!shopifyGetProducts : " & resp.ReasonPhrase)
                    End If
                    jsonResp = Await resp.Content.ReadAsStringAsync
                    pageCustList = DeserializeDC(Of Models.ShopifyCustomerResponse)(jsonResp).customers
                    If pageCustList.Count = 0 Then noMorePages = True
                Else
                    Dim idString As String = idList(0)
                    Dim pars As New Dictionary(Of String, String)
                    pars.Add("ids", idString)
                    pars.Add("limit", 250)
                    req = shopifyConstructRequest(serfrq, HttpMethod.Get, serfrq.shopifyServerURL & "/customers.json", pars, Nothing)
                    resp = Await callShopifyApi(serfrq, req)
                    If Not resp.IsSuccessStatusCode Then
                        Throw New Exception("!shopifyGetCustomers : " & resp.ReasonPhrase)
                    End If
                    jsonResp = Await resp.Content.ReadAsStringAsync
                    Dim custResp As Models.ShopifyCustomerResponse = DeserializeDC(Of Models.ShopifyCustomerResponse)(jsonResp)
                    pageCustList = custResp.customers
                    If pageCustList.Count = 0 Then noMorePages = True
                End If

                Dim respHeaders As HttpResponseHeaders = resp.Headers
                If respHeaders.Contains("Link") Then
                    Dim linkValues As IEnumerable(Of String) = resp.Headers.GetValues("Link")
                    If linkValues.Count > 0 Then
                        nextLink = parseLinkhttpHeader(linkValues.ElementAtOrDefault(0))
                        If nextLink = "" Then noMorePages = True
                    Else
                        noMorePages = True
                    End If
                Else
                    noMorePages = True
                End If

                custList.AddRange(pageCustList)
            Loop

            idList.RemoveAt(0)
        Loop

        ' Customers are wrapped under a "Customers" key before being flattened into a table.
        Dim customersJson As String = "{""Customers"":" & (New System.Web.Script.Serialization.JavaScriptSerializer).Serialize(custList.ToArray) & "}"
        Dim tempTable As DataTable = shopifyCreateDataTableFromJSON(customersJson)
        Dim csvs As String = NetObj.CreateDXFromDataTable(tempTable, 0)
        Return csvs
    End Function

#End Region

#Region "Shopify API calls"

    ''' <summary>
    ''' Keeps a CSV name inside the application base directory. A name such as "..\x.csv", or an
    ''' absolute path elsewhere, resolves outside the base and throws a "!" exception. The trailing
    ''' separator stops a sibling folder with the same prefix from passing. The combined path is
    ''' returned without normalizing.
    ''' </summary>
    Private Function csvPathInBase(fileName As String) As String
        Dim baseDir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim basePath As String = Path.GetFullPath(baseDir)
        If Not basePath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then basePath &= Path.DirectorySeparatorChar
        Dim combined As String = Path.Combine(baseDir, fileName)
        Dim fullPath As String = Path.GetFullPath(combined)
        If Not fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then
            Throw New Exception("!Invalid file name : " & fileName)
        End If
        Return combined
    End Function

    ''' <summary>
    ''' Sends a clone first and keeps req unsent for a single retry, since one HttpRequestMessage
    ''' cannot be sent twice. Non-success responses are logged with function, URL, request body and
    ''' response. Only 429 and 503 lead to a retry; other failures go back to the caller, who must
    ''' check the status.
    ''' </summary>
    Private Async Function callShopifyApi(serfrq As Models.SerializableGenRequest, req As HttpRequestMessage) As Task(Of HttpResponseMessage)
        Try
            Dim retryCodes As List(Of Integer) = {429, 503}.ToList
            Dim resp As HttpResponseMessage = Nothing
            Dim waitMs As Integer = 3000
            Dim clonedReq As HttpRequestMessage = cloneRequest(req)
            Dim reqBody As String = ""
            If Not clonedReq.Content Is Nothing Then
                ' The clone's body is read before sending so that it can appear in the failure
                ' log.
                reqBody = xTrim(Await clonedReq.Content.ReadAsStringAsync())
            End If

            resp = Await httpClient.SendAsync(clonedReq)
            If Not resp.IsSuccessStatusCode Then
                Dim respBody As String = ""
                If Not resp.Content Is Nothing Then
                    respBody = xTrim(Await resp.Content.ReadAsStringAsync())
                End If
                Dim logString As String = "Failed API Call. Func=" & serfrq.funcName & " ReqURL=" & clonedReq.RequestUri.ToString & " ReqBody=" & reqBody & " RespStatusCode=" & resp.StatusCode & " RespReason=" & resp.ReasonPhrase & " RespBody=" & respBody
                addToIntegrationLogFile(logString)
            End If

            If retryCodes.Contains(resp.StatusCode) Then
                Dim sw As New Stopwatch
                sw.Start()
                ' Waits 3000 ms by polling the stopwatch before retrying.
                Do
                Loop While sw.ElapsedMilliseconds < waitMs
                sw.Stop()

                resp = Await httpClient.SendAsync(req)
                Dim retryBody As String = ""
                If Not resp.Content Is Nothing Then
                    retryBody = xTrim(Await resp.Content.ReadAsStringAsync())
                End If
                If Not resp.IsSuccessStatusCode Then
                    Dim retryLog As String = "Retried call but still failed. Func=" & serfrq.funcName & " ReqURL=" & clonedReq.RequestUri.ToString & "ReqBody=" & reqBody & " RespStatusCode=" & resp.StatusCode & " RespReason=" & resp.ReasonPhrase & " RespBody=" & retryBody
                    addToIntegrationLogFile(retryLog)
                End If
                ' Two rate-limit or unavailable responses in a row end the call with a "!" message
                ' asking the user to retry later.
                If retryCodes.Contains(resp.StatusCode) Then
                    Throw New Exception("!Temporarily not able to access Shopify. Please try again in a few minutes")
                End If
            End If

            Return resp
        Catch ex As Exception
            ' Every exception is rewrapped with a "!callShopifyApi : " prefix, so callers see "!"
            ' messages such as "!callShopifyApi : !Temporarily...".
            Throw New Exception("!callShopifyApi : " & ex.Message)
        End Try
    End Function

#End Region

#End Region

End Class
