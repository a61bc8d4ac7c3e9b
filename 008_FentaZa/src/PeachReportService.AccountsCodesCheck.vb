' Supports the accounting and store exports. It checks that ledger control codes and Xero
' crossover codes are filled in, and reads tracking categories and open purchase prepayments
' through NetObj.GetPBSDataDS. It also sends contacts, manual journals and products to Xero,
' WooCommerce and Shopify over the shared httpClient. Results follow one convention: "Success"
' (with counts for uploads) or a string starting with "!" that names the failing step. Database
' errors arrive as a DataSet whose name starts with "!" and are mostly passed straight back.
' Product uploads read parts from the [product] table first, then ask the store which SKUs exist,
' then create or update.
Option Compare Text

Imports System.Net.Http

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

    ''' <summary>"Success" when every control code of glinfo is set, else "!" and the empty ones.</summary>
    Private Function AccountsCodesCheck(ByVal controlCodes As DataSet) As String
        ' A missing set, table or row is reported as an error, not as Success, so an empty
        ' control-code set never passes.
        If controlCodes Is Nothing OrElse controlCodes.Tables.Count = 0 OrElse controlCodes.Tables(0).Rows.Count = 0 Then Return "!AccountsCodesCheck : No control codes"
        Dim missing As New List(Of String)
        For Each c As DataColumn In controlCodes.Tables(0).Columns
            ' Only the first row is checked, one column at a time. Each column whose value is
            ' empty after xTrim is listed by name: blank columns A and C give "!AccountsCodesCheck
            ' : Missing A,C".
            If xTrim(controlCodes.Tables(0).Rows(0)(c)) = "" Then missing.Add(c.ColumnName)
        Next
        If missing.Count > 0 Then Return "!AccountsCodesCheck : Missing " & Join(missing.ToArray, ",")
        Return "Success"
    End Function

    ''' <summary>"Success" when each crossover code names a Xero code, else "!" and the ones that don't.</summary>
    Private Function checkXeroCrossoverCodes(ByVal jobName As String, ByVal crossoverCodes As Dictionary(Of String, String)) As String
        ' An entry counts as unmapped when its value is empty after xTrim, and keys are listed in
        ' the dictionary's enumeration order. An empty dictionary gives Success.
        Dim bad = crossoverCodes.Where(Function(kv) xTrim(kv.Value) = "").Select(Function(kv) kv.Key).ToArray
        If bad.Length > 0 Then Return "!checkXeroCrossoverCodes " & jobName & " : No Xero code for " & Join(bad, ",")
        Return "Success"
    End Function

    ''' <summary>The tracking categories kept in the userlist (field xero_tracking, "name|option" pairs split by ",").</summary>
    Private Function getTrackingCategoriesLatestVersion(ByVal params As Models.XeroPBSParams) As List(Of Models.TrackingCategory)
        Dim list As New List(Of Models.TrackingCategory)
        Dim ds As DataSet = NetObj.GetPBSDataDS("select value from [userlist] where username = 'XeroApi_Settings' and field = 'xero_tracking'", params.dbLocation, params.db, 0, True, params.serverIP, "", False, "")
        If ds.DataSetName.StartsWith("!") OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then Return list
        ' Entries left empty by the split on "," are skipped, for example the one after a trailing
        ' comma.
        For Each pair As String In xTrim(ds.Tables(0).Rows(0)("value")).Split(","c)
            If pair = "" Then Continue For
            ' Appending "|" guarantees at least two parts, so p(1) always exists. "Region|North"
            ' gives Name Region and Option North, "Region" gives an empty Option, and parts after
            ' the second are ignored.
            Dim p() As String = (pair & "|").Split("|"c)
            list.Add(New Models.TrackingCategory With {.Name = p(0), .Option = p(1)})
        Next
        Return list
    End Function

    ''' <summary>The open purchase prepayments (pbstrans ID GIPrePay) as a DX list, "" when none.</summary>
    Private Function getPurchasePrepaymentsForCreditnote(ByVal params As Models.XeroPBSParams, ByVal controlCodes As DataSet, ByVal infoFields As DataSet) As String
        Dim ds As DataSet = NetObj.GetPBSDataDS("select uid, id, suppcode, subtotal, unpaid from [pbstrans] where id = 'GIPrePay' and unpaid <> 0", params.dbLocation, params.db, 0, True, params.serverIP, "", False, "")
        ' Unlike the lookups above, a database error here is thrown instead of returned.
        If ds.DataSetName.StartsWith("!") Then Throw New Exception(ds.DataSetName)
        If ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then Return ""
        Return NetObj.CreateDXFromDataSet(ds)
    End Function

    ''' <summary>Puts the contacts to Xero's Contacts endpoint: "Success" or "!" and the reply.</summary>
    Private Function xeroPostContacts(ByVal params As Models.XeroPBSParams, ByVal contacts As List(Of XeroPBS.Customer)) As String
        ' An empty list makes no request at all.
        If contacts.Count = 0 Then Return "Success"
        Dim body As New Models.XeroContactsResponse
        body.Contacts = contacts.Select(Function(c) New Models.XeroContact With {.ContactNumber = c.ContactNumber, .Name = c.Name, .EmailAddress = c.EmailAddress, .IsCustomer = c.IsCustomer, .IsSupplier = c.IsSupplier}).ToList
        ' The widening conversion copies the matching fields into a SerializableGenRequest for
        ' ConstructRequest. The .Result calls block until the request is built and the reply
        ' arrives.
        Dim req As HttpRequestMessage = ConstructRequest(CType(params, Models.SerializableGenRequest), HttpMethod.Post, "https://api.xero.com/api.xro/2.0/Contacts", Nothing, Serialize(body)).Result
        Dim resp As HttpResponseMessage = httpClient.SendAsync(req).Result
        If Not resp.IsSuccessStatusCode Then Return "!xeroPostContacts : " & resp.Content.ReadAsStringAsync().Result
        Return "Success"
    End Function

    ''' <summary>Puts manual journals to Xero for the given tenant with the given access token.</summary>
    Private Async Function JournalCall(ByVal tenantId As String, ByVal journals As List(Of Models.XeroJournal), ByVal accessToken As String) As Task(Of Models.XeroJournalErrorResponse)
        Dim req As New HttpRequestMessage(HttpMethod.Put, XeroPBS.XeroUrl("https://api.xero.com/api.xro/2.0/ManualJournals"))
        req.Headers.Add("Authorization", "Bearer " & accessToken)
        ' Appending "" turns a Nothing tenant id into an empty header value.
        req.Headers.Add("Xero-Tenant-Id", tenantId & "")
        req.Content = New StringContent(Serialize(New Models.XeroManualJournal With {.manualJournals = journals}), System.Text.Encoding.UTF8, "application/json")
        Dim resp As HttpResponseMessage = Await httpClient.SendAsync(req)
        ' No status check is made here, so the reply body is deserialized as returned whatever the
        ' status code.
        Return Deserialize(Of Models.XeroJournalErrorResponse)(Await resp.Content.ReadAsStringAsync())
    End Function

    ''' <summary>A Neto warehouse reference as a table name: trimmed, without spaces or punctuation.</summary>
    Private Function cleanWarehouse(ByVal whse As String) As String
        ' Removes everything except ASCII letters, digits and underscore: " Main Whse-2 " becomes
        ' "MainWhse2".
        Return System.Text.RegularExpressions.Regex.Replace(xTrim(whse), "[^A-Za-z0-9_]", "")
    End Function

    ''' <summary>
    ''' Uploads the store's products named in productList (part numbers, comma separated) to WooCommerce: a part whose SKU the
    ''' store lacks is created when addNewProducts is set, one it has is updated when updateProducts is set (name and price).
    ''' "Success~created~updated" or "!" and the reason.
    ''' </summary>
    Private Async Function wooUploadProducts(serfrq As Models.SerializableGenRequest) As Task(Of String)
        Dim parts As String() = xTrim(serfrq.productList).Split({","c}, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length = 0 Then Return "Success~0~0"
        ' Single quotes in part numbers are doubled before they go into the IN list. A part absent
        ' from [product] produces no row, so it is neither created nor updated.
        Dim ds As DataSet = NetObj.GetPBSDataDS("select part, descr, price1 from [product] where part in ('" & Join(parts.Select(Function(p) xTrim(p).Replace("'", "''")).ToArray, "','") & "')", serfrq.dbLocation, serfrq.db, 0, True, serfrq.serverIP)
        If ds.DataSetName.StartsWith("!") Then Return ds.DataSetName
        Dim batch As New Models.WooProductBatch
        For Each r As DataRow In ds.Tables(0).Rows
            Dim prod As New Models.WooProduct With {.sku = xTrim(r("part")), .name = xTrim(r("descr")), .regular_price = xVal(r("price1")).ToString("0.00", Globalization.CultureInfo.InvariantCulture)}
            ' One GET per part looks up its SKU in the store. The first non-success reply ends the
            ' whole upload before any batch is sent.
            Dim req As HttpRequestMessage = wooConstructRequest(serfrq, HttpMethod.Get, serfrq.wooServerURL & "/products", New Dictionary(Of String, String) From {{"sku", Uri.EscapeDataString(prod.sku)}}, Nothing)
            Dim resp As HttpResponseMessage = Await httpClient.SendAsync(req)
            If Not resp.IsSuccessStatusCode Then Return "!wooUploadProducts : " & resp.ReasonPhrase
            Dim found As List(Of Models.WooProduct) = DeserializeDC(Of List(Of Models.WooProduct))(Await resp.Content.ReadAsStringAsync)
            ' With both flags off nothing is queued. When the store returns several products for
            ' one SKU, the first one's id is used for the update.
            If found.Count = 0 AndAlso serfrq.addNewProducts Then batch.create.Add(prod)
            If found.Count > 0 AndAlso serfrq.updateProducts Then prod.id = found(0).id : batch.update.Add(prod)
        Next
        ' All creates and updates go in a single POST to the batch endpoint, which is skipped when
        ' nothing was queued. The counts reported are the queued ones.
        If batch.create.Count + batch.update.Count > 0 Then
            Dim resp As HttpResponseMessage = Await httpClient.SendAsync(wooConstructRequest(serfrq, HttpMethod.Post, serfrq.wooServerURL & "/products/batch", Nothing, Serialize(batch)))
            If Not resp.IsSuccessStatusCode Then Return "!wooUploadProducts : " & resp.ReasonPhrase
        End If
        Return "Success~" & batch.create.Count & "~" & batch.update.Count
    End Function

    ''' <summary>
    ''' Uploads the store's products named in productList (part numbers, comma separated) to Shopify: the shop's products are
    ''' listed, a part whose SKU the shop lacks is created when addNewProducts is set, one it has is updated when updateProducts
    ''' is set (title and price). "Success~created~updated" or "!" and the reason.
    ''' </summary>
    Private Async Function shopifyUploadProducts(serfrq As Models.SerializableGenRequest) As Task(Of String)
        ' Requested parts are trimmed and compared case-insensitively, so " ab1" and "AB1" are the
        ' same part, and duplicates collapse.
        Dim parts As New HashSet(Of String)(xTrim(serfrq.productList).Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(p) xTrim(p)), StringComparer.OrdinalIgnoreCase)
        If parts.Count = 0 Then Return "Success~0~0"
        ' Unlike the WooCommerce path, the whole product table is read and then filtered in memory
        ' against the requested set.
        Dim ds As DataSet = NetObj.GetPBSDataDS("select part, descr, price1 from [product]", serfrq.dbLocation, serfrq.db, 0, True, serfrq.serverIP)
        If ds.DataSetName.StartsWith("!") Then Return ds.DataSetName
        Dim shop As New Dictionary(Of String, Models.ShopifyProduct)(StringComparer.OrdinalIgnoreCase)
        Dim nextLink As String = serfrq.shopifyServerURL & "/products.json?limit=250"
        ' Pages of up to 250 products are read while parsing the Link header yields a non-empty
        ' address. Each product is indexed by its first variant's SKU, a product with no SKU on
        ' that variant is left out, and a later product with the same SKU replaces the earlier
        ' one.
        Do While nextLink > ""
            Dim resp As HttpResponseMessage = Await callShopifyApi(serfrq, shopifyConstructRequest(serfrq, HttpMethod.Get, nextLink, Nothing, Nothing))
            If Not resp.IsSuccessStatusCode Then Return "!shopifyUploadProducts : " & resp.ReasonPhrase
            For Each prod As Models.ShopifyProduct In DeserializeDC(Of Models.ShopifyProductResponse)(Await resp.Content.ReadAsStringAsync).products
                If prod.variants.Count > 0 AndAlso xTrim(prod.variants(0).sku) > "" Then shop(xTrim(prod.variants(0).sku)) = prod
            Next
            nextLink = If(resp.Headers.Contains("Link"), parseLinkhttpHeader(resp.Headers.GetValues("Link").First), "")
        Loop
        Dim created As Integer = 0, updated As Integer = 0
        For Each r As DataRow In ds.Tables(0).Rows
            If Not parts.Contains(xTrim(r("part"))) Then Continue For
            Dim vrt As New Models.ShopifyProductVariants With {.sku = xTrim(r("part")), .price = xVal(r("price1")).ToString("0.00", Globalization.CultureInfo.InvariantCulture)}
            Dim prod As New Models.ShopifyProduct With {.title = xTrim(r("descr")), .images = Nothing, .variants = New List(Of Models.ShopifyProductVariants) From {vrt}}
            Dim req As HttpRequestMessage = Nothing
            ' The SKU decides between create and update. When the matching flag is off, req stays
            ' Nothing and the part is skipped.
            If Not shop.ContainsKey(vrt.sku) AndAlso serfrq.addNewProducts Then
                req = shopifyConstructRequest(serfrq, HttpMethod.Post, serfrq.shopifyServerURL & "/products.json", Nothing, "{""product"":" & Serialize(prod) & "}")
            ElseIf shop.ContainsKey(vrt.sku) AndAlso serfrq.updateProducts Then
                ' Both the product id and the first variant's id are set, so the PUT refers to the
                ' existing product and its first variant.
                prod.id = shop(vrt.sku).id : vrt.id = shop(vrt.sku).variants(0).id
                req = shopifyConstructRequest(serfrq, HttpMethod.Put, serfrq.shopifyServerURL & "/products/" & prod.id & ".json", Nothing, "{""product"":" & Serialize(prod) & "}")
            End If
            If req Is Nothing Then Continue For
            Dim resp As HttpResponseMessage = Await callShopifyApi(serfrq, req)
            ' A failed call ends the loop, so products already sent stay uploaded but are not
            ' counted in the reply.
            If Not resp.IsSuccessStatusCode Then Return "!shopifyUploadProducts : " & resp.ReasonPhrase
            ' A create leaves prod.id Nothing, which is how the two counts are told apart.
            If prod.id Is Nothing Then created += 1 Else updated += 1
        Next
        Return "Success~" & created & "~" & updated
    End Function

End Class
