' Pulls orders, customers and products from a WooCommerce REST API and writes order links back to
' it, using the shared httpClient and requests built by wooConstructRequest from the server URL
' and settings in a SerializableGenRequest. The order and customer readers page through results
' and collect them into lists. They wrap each list as {"Orders":[...]} or {"Customers":[...]}
' JSON, then turn it into a DataTable and a DX string through wooCreateDataTableFromJSON and
' NetObj.CreateDXFromDataTable. Orders that already carry a pbsid meta entry are left out, and
' wooUpdateOrders is what writes that entry. Most methods report failure as a returned string
' starting with "!"; wooGetWooProducts throws instead.
Option Compare Text

Imports System.Net.Http
Imports PeachOnlineServer.OLS
Imports PeachOnlineServer.NetworkingForWS
Imports PeachOnlineServer

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

#Region "WooCommerce functions"
    ''' <summary>
    ''' Uses the store's system_status endpoint as a connectivity test. A success returns the raw
    ''' JSON body, and any other status returns a "!" message carrying the HTTP reason phrase.
    ''' </summary>
    Private Async Function wooCheckConnection(serfrq As Models.SerializableGenRequest) As Task(Of String)
        Try
            addToIntegrationLogFile("#Stage 2.0: hit " & serfrq.funcName)
            Dim req As HttpRequestMessage = wooConstructRequest(serfrq, HttpMethod.Get, serfrq.wooServerURL & "/system_status", Nothing, Nothing)
            addToIntegrationLogFile("#Stage 2.1: " & serfrq.funcName & " Constructued request")
            Dim resp As HttpResponseMessage = Await httpClient.SendAsync(req)
            addToIntegrationLogFile("#Stage 2.2: " & serfrq.funcName & " Received response")


            If Not resp.IsSuccessStatusCode Then
                Return "!Failed to connect : " & resp.ReasonPhrase
            Else
                Return resp.Content.ReadAsStringAsync().Result
            End If
        Catch ex As Exception
            Dim errString As String = ex.Message
            ' Callers detect errors by the leading "!". The function name is prefixed only when
            ' the message lacks one, so a "!" message raised deeper keeps its own origin.
            If Not errString.StartsWith("!") Then errString = "!wooCheckConnection : " & errString
            Return errString
        End Try
    End Function



    ''' <summary>
    ''' Collects orders not yet linked to a pbsid in two passes. The first pass uses the requested
    ''' status and date range; the second reads completed orders. Each pass asks for at most 5 pages
    ''' of 100, so at most 500 orders per pass, and stops early at an empty page. Nothing is
    ''' deduplicated between the passes, so an order returned by both appears twice in the output.
    ''' </summary>
    Private Async Function wooGetWooOrders(serfrq As Models.SerializableGenRequest) As Task(Of String)
        Try
            addToIntegrationLogFile("#Stage 2.0: hit " & serfrq.funcName)
            Dim wooOrders As New List(Of Models.WooOrder)()
            Dim noMoreOrders As Boolean = False

            Dim page As Integer = 1
            ' The loop ends on an empty page or after page 5, so a final full page of 100 costs
            ' one more request to find the end unless the page cap is reached first.
            Do Until noMoreOrders Or page > 5
                Dim pars As New Dictionary(Of String, String)
                If xTrim(serfrq.fromDate) > "" Then pars.Add("after", CDate(serfrq.fromDate).ToString("u"))
                ' One day is added to toDate so orders placed during that day still fall before
                ' the cutoff. Both bounds use the "u" sortable date pattern.
                If xTrim(serfrq.toDate) > "" Then pars.Add("before", CDate(serfrq.toDate).AddDays(1).ToString("u"))
                addToIntegrationLogFile("#Stage 2.1: hit " & serfrq.funcName)
                pars.Add("order", "desc")
                pars.Add("status", serfrq.orderStatus)

                ' page and per_page are Integers placed into a String dictionary and rely on
                ' implicit conversion.
                pars.Add("page", page)
                pars.Add("per_page", 100)
                Dim req As HttpRequestMessage = wooConstructRequest(serfrq, HttpMethod.Get, serfrq.wooServerURL & "/orders", pars, Nothing)
                addToIntegrationLogFile("#Stage 2.2: hit " & serfrq.funcName)

                Dim resp As HttpResponseMessage = Await httpClient.SendAsync(req)
                addToIntegrationLogFile("#Stage 2.3: hit " & serfrq.funcName)

                ' A failed page returns at once and discards every order gathered so far.
                If Not resp.IsSuccessStatusCode Then
                    Dim errString As String = Await resp.Content.ReadAsStringAsync
                    Return "!Failed getting WooCommerce Orders : " & resp.ReasonPhrase
                Else
                    Dim jsonString As String = Await resp.Content.ReadAsStringAsync
                    addToIntegrationLogFile("#Stage 2.4: hit " & serfrq.funcName)
                    Dim respWooOrders As List(Of Models.WooOrder) = DeserializeDC(Of List(Of Models.WooOrder))(jsonString)
                    addToIntegrationLogFile("#Stage 2.5: hit " & serfrq.funcName)

                    ' An empty page ends the loop after this iteration; page is still advanced.
                    If respWooOrders.Count = 0 Then noMoreOrders = True

                    Dim pageWooOrders As New List(Of Models.WooOrder)
                    For Each order As Models.WooOrder In respWooOrders
                        Dim missingMetaData As Boolean = True
                        If Not order.meta Is Nothing Then
                            If order.meta.Count > 0 Then
                                For Each metaitem As Models.WooMeta In order.meta
                                    ' Option Compare Text makes this key match case-insensitive.
                                    ' Any order carrying a pbsid meta entry counts as already
                                    ' linked and is skipped.
                                    If LCase(metaitem.metakey = "pbsid") Then
                                        missingMetaData = False
                                        Exit For
                                    End If
                                Next
                            End If
                        End If

                        If missingMetaData Then pageWooOrders.Add(order)

                    Next

                    wooOrders.AddRange(pageWooOrders)
                    page = page + 1

                End If
            Loop
            page = 1
            noMoreOrders = False
            Do Until noMoreOrders Or page > 5
                Dim pars As New Dictionary(Of String, String)
                ' Unlike the first pass, this pass always sends a lower bound. When no fromDate is
                ' supplied it is seven days before the current UTC time.
                If xTrim(serfrq.fromDate) > "" Then pars.Add("after", CDate(serfrq.fromDate).ToString("u")) Else pars.Add("after", (DateTime.UtcNow.AddDays(-7)).ToString("u"))
                If xTrim(serfrq.toDate) > "" Then pars.Add("before", CDate(serfrq.toDate).AddDays(1).ToString("u"))
                addToIntegrationLogFile("#Stage 2.1: hit " & serfrq.funcName)
                pars.Add("order", "desc")
                ' The status is fixed to completed here, independent of serfrq.orderStatus.
                pars.Add("status", "completed")

                pars.Add("page", page)
                pars.Add("per_page", "100")
                Dim req As HttpRequestMessage = wooConstructRequest(serfrq, HttpMethod.Get, serfrq.wooServerURL & "/orders", pars, Nothing)
                addToIntegrationLogFile("#Stage 2.2: hit " & serfrq.funcName)

                Dim resp As HttpResponseMessage = Await httpClient.SendAsync(req)
                addToIntegrationLogFile("#Stage 2.3: hit " & serfrq.funcName)

                If Not resp.IsSuccessStatusCode Then
                    Dim errString As String = Await resp.Content.ReadAsStringAsync
                    Return "!Failed getting WooCommerce Orders : " & resp.ReasonPhrase
                Else
                    Dim jsonString As String = Await resp.Content.ReadAsStringAsync
                    addToIntegrationLogFile("#Stage 2.4: hit " & serfrq.funcName)
                    Dim respWooOrders As List(Of Models.WooOrder) = DeserializeDC(Of List(Of Models.WooOrder))(jsonString)
                    addToIntegrationLogFile("#Stage 2.5: hit " & serfrq.funcName)

                    If respWooOrders.Count = 0 Then noMoreOrders = True

                    Dim pageWooOrders As New List(Of Models.WooOrder)
                    For Each order As Models.WooOrder In respWooOrders
                        Dim missingMetaData As Boolean = True
                        If Not order.meta Is Nothing Then
                            If order.meta.Count > 0 Then
                                For Each metaitem As Models.WooMeta In order.meta
                                    If LCase(metaitem.metakey = "pbsid") Then
                                        missingMetaData = False
                                        Exit For
                                    End If
                                Next
                            End If
                        End If

                        If missingMetaData Then pageWooOrders.Add(order)

                    Next

                    wooOrders.AddRange(pageWooOrders)
                    page = page + 1

                End If
            Loop
            addToIntegrationLogFile("#Stage 2.6: hit " & serfrq.funcName)
            ' Line items with an empty SKU get wooMiscPart, so no line is passed on with a blank
            ' SKU.
            For Each order As Models.WooOrder In wooOrders
                For Each itm As Models.WooLineItem In order.orderlineitems
                    If itm.linesku = "" Then itm.linesku = serfrq.wooMiscPart
                Next
            Next
            addToIntegrationLogFile("#Stage 2.7: hit " & serfrq.funcName)

            ' Wrapping the array under an Orders key gives wooCreateDataTableFromJSON a named root
            ' object. The resulting DataTable becomes the DX string returned to the caller.
            Dim ordersJson As String = "{""Orders"":" & (New System.Web.Script.Serialization.JavaScriptSerializer).Serialize(wooOrders.ToArray) & "}"
            addToIntegrationLogFile("#Stage 2.8: hit " & serfrq.funcName)

            Dim tempTable As DataTable = wooCreateDataTableFromJSON(ordersJson)
            addToIntegrationLogFile("#Stage 2.9: hit " & serfrq.funcName)

            Dim csvs As String = NetObj.CreateDXFromDataTable(tempTable, 0)
            addToIntegrationLogFile("#Stage 2.9.1: hit " & serfrq.funcName)


            Return csvs
        Catch ex As Exception
            Dim errString As String = ex.Message
            If Not errString.StartsWith("!") Then errString = "!wooGetWooOrders : " & errString
            Return errString
        End Try
    End Function

    ''' <summary>
    ''' Fetches customers in ascending order, up to 5 pages of 100, and stops at the first empty
    ''' page. When usernameList is blank, no include filter is sent and every customer up to the
    ''' page cap is read.
    ''' </summary>
    Private Async Function wooGetWooCustomers(serfrq As Models.SerializableGenRequest) As Task(Of String)
        Try
            addToIntegrationLogFile("#Stage 2.0: hit " & serfrq.funcName)
            Dim wooCustomers As New List(Of Models.WooCustomer)()
            Dim noMoreCustomers As Boolean = False

            Dim page As Integer = 1
            Do Until noMoreCustomers Or page > 5
                Dim pars As New Dictionary(Of String, String)
                ' usernameList is pipe-separated and goes out comma-joined; for example "12|15"
                ' becomes include=12,15.
                Dim usernamearray() As String = Split(serfrq.usernameList, "|")
                Dim usernameString As String = Join(usernamearray, ",")
                addToIntegrationLogFile("# " & serfrq.funcName & " Page =  " & page & " : UserNameList = " & usernameString)
                If xTrim(serfrq.usernameList) > "" Then pars.Add("include", usernameString)

                pars.Add("order", "asc")
                pars.Add("page", page)
                pars.Add("per_page", "100")
                Dim req As HttpRequestMessage = wooConstructRequest(serfrq, HttpMethod.Get, serfrq.wooServerURL & "/customers", pars, Nothing)
                addToIntegrationLogFile("# " & serfrq.funcName & " : Constructed Request = " & req.RequestUri.ToString)

                Dim resp As HttpResponseMessage = Await httpClient.SendAsync(req)
                addToIntegrationLogFile("# " & serfrq.funcName & " : Received Response")

                If Not resp.IsSuccessStatusCode Then
                    Return "!Failed getting WooCommerce Customers : " & resp.ReasonPhrase
                Else
                    Dim jsonString As String = Await resp.Content.ReadAsStringAsync
                    ' The full response body of every page is written to the integration log.
                    addToIntegrationLogFile("# " & serfrq.funcName & " : Response Body = " & jsonString)
                    Dim respWooCustomers As List(Of Models.WooCustomer) = DeserializeDC(Of List(Of Models.WooCustomer))(jsonString)
                    addToIntegrationLogFile("# " & serfrq.funcName & " : Deserialised body")

                    If respWooCustomers.Count = 0 Then noMoreCustomers = True

                    wooCustomers.AddRange(respWooCustomers)
                    page = page + 1
                End If
            Loop


            Dim customersJson As String = "{""Customers"":" & (New System.Web.Script.Serialization.JavaScriptSerializer).Serialize(wooCustomers.ToArray) & "}"

            Dim tempTable As DataTable = wooCreateDataTableFromJSON(customersJson)

            Dim csvs As String = NetObj.CreateDXFromDataTable(tempTable, 0)

            Return csvs
        Catch ex As Exception
            Dim errString As String = ex.Message
            If Not errString.StartsWith("!") Then errString = "!wooGetWooCustomers : " & errString
            Return errString
        End Try
    End Function

    ''' <summary>
    ''' Posts order updates to the batch endpoint in groups of 100. orderList is comma-separated,
    ''' and each entry is an order id and a value joined by an underscore. The value is written as
    ''' the order's pbsid meta entry, which is what makes wooGetWooOrders skip that order later.
    ''' </summary>
    Private Async Function wooUpdateOrders(serfrq As Models.SerializableGenRequest) As Task(Of String)
        Try
            addToIntegrationLogFile("#Stage 2.0: hit " & serfrq.funcName)
            Dim pageSize As Integer = 100

            Dim orderList As List(Of String) = serfrq.orderList.Split(",").ToList
            addToIntegrationLogFile("# " & serfrq.funcName & " : OrderList = " & serfrq.orderList)
            Dim sw As New Models.PBSStopwatch
            Do Until orderList.Count = 0
                sw.Start()

                'get batch of orders
                Dim jsonString As String = ""
                Dim pJobs As IEnumerable(Of String) = orderList.Take(pageSize)

                Dim body As New Models.WooOrderBatch
                For Each itm As String In pJobs
                    ' For example, "1234_5678" gives order id 1234 and pbsid 5678. An entry
                    ' without an underscore makes index 1 out of range, and the exception ends the
                    ' call with a "!" string.
                    Dim orderid As String = Split(itm, "_")(0)
                    Dim orderSI As String = Split(itm, "_")(1)
                    Dim tmpOrder As New Models.WooOrder
                    tmpOrder.orderid = orderid
                    ' The status is sent only when orderStatus is non-blank and not "no change"
                    ' (matched case-insensitively); otherwise the batch only adds metadata.
                    If serfrq.orderStatus > "" And Not LCase(serfrq.orderStatus) = "no change" Then tmpOrder.orderstatus = serfrq.orderStatus
                    Dim tmpMeta As New Models.WooMeta
                    tmpMeta.metakey = "pbsid"
                    tmpMeta.metavalue = orderSI
                    Dim metaList As New List(Of Models.WooMeta)
                    metaList.Add(tmpMeta)
                    tmpOrder.meta = metaList

                    body.update.Add(tmpOrder)
                Next

                jsonString = Serialize(body)
                addToIntegrationLogFile("# " & serfrq.funcName & " : Serialised body for request")
                Dim req As HttpRequestMessage = wooConstructRequest(serfrq, HttpMethod.Post, serfrq.wooServerURL & "/orders/batch", Nothing, jsonString)
                Dim resp As HttpResponseMessage = Await httpClient.SendAsync(req)
                ' A failed batch returns at once, and batches already posted stay applied on the
                ' server.
                If Not resp.IsSuccessStatusCode Then
                    Return "!Failed updating WooCommerce Orders : " & resp.ReasonPhrase
                Else
                    jsonString = Await resp.Content.ReadAsStringAsync
                    addToIntegrationLogFile("# " & serfrq.funcName & " : Received response. Body = " & jsonString)
                End If

                ' Removes the entries just sent; with 250 entries the batches are 100, 100 and 50,
                ' and the loop ends when the list is empty.
                If orderList.Count > 100 Then
                    orderList.RemoveRange(0, 100)
                Else
                    orderList.RemoveRange(0, orderList.Count)
                End If
            Loop

            Return "Success"

        Catch ex As Exception
            Dim errString As String = ex.Message
            If Not errString.StartsWith("!") Then errString = "!wooGetWooCustomers : " & errString
            Return errString
        End Try
    End Function

#End Region

#Region "WooCommerce API functions"

    ''' <summary>
    ''' Fetches products by id and returns the combined list. Failures throw rather than return a
    ''' "!" string, so callers must catch them.
    ''' </summary>
    Private Async Function wooGetWooProducts(serfrq As Models.SerializableGenRequest, prodIDList As List(Of String)) As Task(Of List(Of Models.WooProduct))
        addToIntegrationLogFile("#Stage 2.0: hit " & serfrq.funcName)

        Dim pageNum As Integer = 1

        Dim prodList As New List(Of Models.WooProduct)
        Dim prodIDstring As String = Join(prodIDList.ToArray, ",")
        addToIntegrationLogFile("# " & serfrq.funcName & " :  IdString = " & prodIDstring)
        If prodIDstring Is Nothing Then Return prodList

        Dim idList As New List(Of String)
        ' Long id lists are sent in chunks of 50 ids. For example, 120 five-digit ids join to 719
        ' characters, over the 500 limit, so they go out as chunks of 50, 50 and 20.
        If prodIDstring.Length > 500 Then
            addToIntegrationLogFile("# " & serfrq.funcName & " :  Splitting ID string")

            ' This refers to the caller's list rather than a copy, so the RemoveRange below
            ' empties prodIDList while the chunks are built.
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

        Do Until idList.Count = 0
            Dim noMorePages As Boolean = False
            pageNum = 1

            ' Each chunk is paged by 100 until an empty page arrives; unlike the order and
            ' customer readers, there is no page cap.
            Do Until noMorePages
                Dim idString As String = idList(0)
                Dim pars As New Dictionary(Of String, String)
                pars.Add("include", idString)
                pars.Add("per_page", 100)
                pars.Add("page", pageNum)
                Dim req As HttpRequestMessage = wooConstructRequest(serfrq, HttpMethod.Get, serfrq.wooServerURL & "/products", pars, Nothing)
                addToIntegrationLogFile("# " & serfrq.funcName & " :  Constructed request. Request = " & req.RequestUri.ToString)
                Dim resp As HttpResponseMessage = Await httpClient.SendAsync(req)

                If Not resp.IsSuccessStatusCode Then
                    Throw New System.Exception("!wooGetWooProducts : " & resp.ReasonPhrase)
                End If

                Dim jsonResp As String = Await resp.Content.ReadAsStringAsync
                addToIntegrationLogFile("# " & serfrq.funcName & " :  Received response. Body = " & jsonResp)
                Dim pageProdList As List(Of Models.WooProduct) = DeserializeDC(Of List(Of Models.WooProduct))(jsonResp)
                addToIntegrationLogFile("# " & serfrq.funcName & " :  Deserialised response body")

                If pageProdList.Count = 0 Then noMorePages = True

                prodList.AddRange(pageProdList)
                pageNum = pageNum + 1
            Loop

            ' The chunk at the front is dropped only after all of its pages are read.
            idList.RemoveAt(0)
        Loop

        Return prodList
    End Function

    ''' <summary>
    ''' Splits the comma-separated productList, fetches those products and returns them serialized
    ''' as JSON. Any exception from the fetch becomes a "!" string.
    ''' </summary>
    Private Async Function wooGetWooPictures(serfrq As Models.SerializableGenRequest) As Task(Of String)
        addToIntegrationLogFile("#Stage 2.0: hit " & serfrq.funcName)
        Try
            Dim idList As List(Of String) = Split(serfrq.productList, ",").ToList
            addToIntegrationLogFile("# " & serfrq.funcName & " :  Getting pictures for IDs = " & serfrq.productList)
            Dim product_list As List(Of Models.WooProduct) = Await wooGetWooProducts(serfrq, idList)
            addToIntegrationLogFile("# " & serfrq.funcName & " :  Received response and deserialised")
            Dim jsonRes As String = Serialize(product_list)
            Return jsonRes
        Catch ex As Exception
            Return "!wooGetWooPictures : " & ex.Message
        End Try
    End Function

#End Region

End Class
