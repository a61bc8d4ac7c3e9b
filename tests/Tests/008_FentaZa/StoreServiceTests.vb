' 008: the online-store, SMS and Xero jobs over HTTP on the web host, against the outside-server stand-ins.
Public Class StoreServiceTests
    Private Shared ReadOnly Woo As String = "http://127.0.0.1:" & ReportServiceHost.StubPort + 2 & "/wp-json/wc/v3"
    Private Shared ReadOnly Shop As String = "http://127.0.0.1:" & ReportServiceHost.StubPort + 4 & "/admin/api/2023-01"
    ''' <summary>
    ''' One store is shared by every test that takes no folder of its own. Its two GLTrn rows share
    ''' ID '5' and form one balanced entry: 110 debit on 1-1100 and 110 credit on 4-1000. Tests
    ''' write to it: resetsupplierbalances zeroes Supplier S1's Total of 40, and journal posting
    ''' sets Exported on the GLTrn rows.
    ''' </summary>
    Private Shared ReadOnly Store As String = ReportServiceHost.NewStore(
        "INSERT INTO Product (Part, Descr, Price1) VALUES ('P1', 'Widget', 12.5)", "INSERT INTO Product (Part, Descr, Price1) VALUES ('P2', 'Gadget', 3)",
        "INSERT INTO Customer (CustCode, Name, Accountsemail) VALUES ('T1', 'Trade One', 'ann@client.local')",
        "INSERT INTO Supplier (SuppCode, Name, Total, [Current]) VALUES ('S1', 'Supplies Ltd', 40, 40)",
        "UPDATE GLInfo SET DateLocked = #01/Jan/2024#, CustCtrl = '1-1100', GSTPayableCtrl = '2-2100', GSTInputCtrl = '2-2200'", "UPDATE BusInfo SET defaulttax = 'A'", "UPDATE PbsInfo SET TaxRateA = 10",
        "INSERT INTO GLTrn (ID, DueDate, Reference, GLCode, Debit, Credit, TrnType) VALUES ('5', #10/Mar/2024#, 'Daily Sales', '1-1100', 110, 0, 'GL')",
        "INSERT INTO GLTrn (ID, DueDate, Reference, GLCode, Debit, Credit, TrnType) VALUES ('5', #10/Mar/2024#, 'Daily Sales', '4-1000', 0, 110, 'GL')")

    Shared Sub New()
        ReportServiceHost.Stub("WooServer", ReportServiceHost.StubPort + 2) : ReportServiceHost.Stub("ShopifyServer", ReportServiceHost.StubPort + 4)
        ReportServiceHost.Stub("NetoServer", 8193) : ReportServiceHost.Stub("SmsServer", ReportServiceHost.StubPort + 5) : ReportServiceHost.Stub("XeroServer", 8191)
    End Sub

    ' Puts a record on a stand-in as the store's own site would (the service's REST create call).
    Private Shared Function Put(url As String, json As String, Optional auth As String = Nothing) As String
        Using c As New Net.WebClient
            ' The Woo calls carry their keys in the query string and pass no auth. The Shopify
            ' calls pass ShopAuth, a Basic header.
            If auth IsNot Nothing Then c.Headers(Net.HttpRequestHeader.Authorization) = auth
            ' UploadString sends a POST and returns the response body, which holds the created
            ' record as JSON.
            Return c.UploadString(url, json)
        End Using
    End Function

    ' The id the stand-in gave the record it created (written just before its creation date).
    Private Shared Function IdOf(json As String) As String
        ' The digits must be followed at once by ,"date_created" or ,"created_at". For example,
        ' {"id":17,"date_created":"…"} gives "17". Any other "id" in the body, such as a line
        ' item's, is skipped. If nothing matches, Groups(1).Value is an empty string, not Nothing.
        Return Text.RegularExpressions.Regex.Match(json, """id"":(\d+),""(date_created|created_at)""").Groups(1).Value
    End Function

    Private Shared Function Call_(fn As String, json As String) As String
        ' Every service call goes through this wrapper. The request text is passed through
        ' ReportServiceHost.Alpha before ReportServiceHost.Post sends it under the function name.
        Return ReportServiceHost.Post(fn, ReportServiceHost.Alpha(json))
    End Function

    Private Shared Function WooCall(func As String, extra As String, Optional secret As String = "cs_local") As String
        ' The JSON is built by concatenation with no escaping, so extra must already start with a
        ' comma and hold valid key/value pairs. The secret is a parameter so that a test can send
        ' a wrong key.
        Return Call_("prs_woowebservice", "{""funcName"":""" & func & """,""wooServerURL"":""" & Woo & """,""wooUsername"":""ck_local"",""wooPassword"":""" & secret &
                     """,""dbLocation"":""" & Store & """,""db"":""pbs.mdb""" & extra & "}")
    End Function

    Private Shared Function ShopCall(func As String, extra As String) As String
        Return Call_("prs_shopifywebservice", "{""funcName"":""" & func & """,""shopifyServerURL"":""" & Shop & """,""shopifyUsername"":""shop_user"",""shopifyPassword"":""shop_pass""" & extra & "}")
    End Function

    Private Shared Function XeroCall(func As String, extra As String, Optional folder As String = Nothing) As String
        ' When folder is Nothing, the If operator falls back to the shared Store. Tests that mark
        ' rows exported pass their own folder so they do not disturb the shared one.
        Return Call_("prs_xerowebservice", "{""funcName"":""" & func & """,""dbLocation"":""" & If(folder, Store) & """,""db"":""pbs.mdb"",""serverIP"":"""",""xeroClientId"":""cid"",""xeroClientSecret"":""csec""" & extra & "}")
    End Function

    Private Shared ReadOnly ShopAuth As String = "Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("shop_user:shop_pass"))

    <Fact>
    Public Sub Woo_OrderPlacedOnTheStore_ComesBackThroughGetOrders_ThenIsMarkedDone()
        ' The second line item has no sku. It is the one the order listing must report under the
        ' misc part given in wooMiscPart.
        Dim order As String = Put(Woo & "/orders?consumer_key=ck_local&consumer_secret=cs_local", "{""status"":""processing"",""total"":""22.00"",""billing"":{""first_name"":""Ann""},""line_items"":[{""sku"":""P1"",""quantity"":2,""total"":""20.00""},{""quantity"":1,""total"":""2.00""}]}")
        Dim id As String = IdOf(order)
        Dim dx As String = WooCall("getorders", ",""orderStatus"":""processing"",""wooMiscPart"":""MISC""")
        ' Fields in the listing are separated by "~_". Wrapping the id in that separator keeps an
        ' id such as 5 from matching inside 15. "P1^MISC" shows the skuless line reported as MISC
        ' next to P1.
        Assert.Contains("~_" & id & "~_", dx) : Assert.Contains("P1^MISC", dx) : Assert.Contains("~_Ann~_", dx)
        ' orderList pairs the site's order id with an invoice id after "_". Once the status is
        ' completed, the processing listing must drop the order.
        Assert.Equal("Success", WooCall("updateorders", ",""orderList"":""" & id & "_SI9"",""orderStatus"":""completed"""))
        Assert.DoesNotContain("~_" & id & "~_", WooCall("getorders", ",""orderStatus"":""processing"""))
    End Sub

    <Fact>
    Public Sub Woo_UploadProducts_CreatesTheStoresPartsOnTheSite()
        ' The result reads as Success~added~updated. The first upload adds P1 and P2 and gives
        ' Success~2~0. Running the same upload again finds both and updates them, giving
        ' Success~0~2. The two calls must stay in this order.
        Assert.Equal("Success~2~0", WooCall("uploadproducts", ",""productList"":""P1,P2"",""addNewProducts"":true,""updateProducts"":true"))
        Assert.Equal("Success~0~2", WooCall("uploadproducts", ",""productList"":""P1,P2"",""addNewProducts"":true,""updateProducts"":true"))
        Using c As New Net.WebClient
            Dim p1 As String = c.DownloadString(Woo & "/products?sku=P1&consumer_key=ck_local&consumer_secret=cs_local")
            ' Price1 of 12.5 must reach the site as the two-decimal text "12.50".
            Assert.Contains("""name"":""Widget""", p1) : Assert.Contains("""regular_price"":""12.50""", p1)
            Dim id As String = IdOf(p1)
            ' getpictures takes the site's product id, taken from the product JSON, not the part
            ' code.
            Assert.Contains("""sku"":""P1""", WooCall("getpictures", ",""productList"":""" & id & """"))
        End Using
    End Sub

    <Fact>
    Public Sub Woo_WrongStoreKey_GetsTheCodesOwnError()
        Assert.Equal("!Failed getting WooCommerce Orders : Unauthorized", WooCall("getorders", ",""orderStatus"":""processing""", "wrong"))
    End Sub

    <Fact>
    Public Sub Woo_GetCustomers_ListsTheNamedCustomers()
        Dim c As String = Put(Woo & "/customers?consumer_key=ck_local&consumer_secret=cs_local", "{""email"":""bob@client.local"",""first_name"":""Bob"",""billing"":{""city"":""Perth""}}")
        Dim id As String = IdOf(c)
        ' usernameList takes the site's customer id. The city is checked between "~_" separators
        ' so that only a whole field matches.
        Dim dx As String = WooCall("getcustomers", ",""usernameList"":""" & id & """")
        Assert.Contains("bob@client.local", dx) : Assert.Contains("~_Perth~_", dx)
    End Sub

    <Fact>
    Public Sub Shopify_OrderPlacedOnTheStore_ComesBackThroughGetOrders_UntilTagged()
        ' Like the Woo order, one line has no sku. The order is posted with the Basic header, and
        ' IdOf finds its id before "created_at".
        Dim order As String = Put(Shop & "/orders.json", "{""order"":{""email"":""ann@client.local"",""total_price"":""22.00"",""line_items"":[{""sku"":""P1"",""quantity"":2,""price"":""10.00""},{""quantity"":1,""price"":""2.00""}]}}", ShopAuth)
        Dim id As String = IdOf(order)
        Dim dx As String = ShopCall("getorders", ",""orderStatus"":""Processed"",""shopifyMiscPart"":""MISC""")
        Assert.Contains("~_" & id & "~_", dx) : Assert.Contains("ann@client.local", dx)
        ' The status sent is the same Processed the listing filters on. The order still must not
        ' come back afterwards, so a changed status alone is not what drops it from the list.
        Assert.Equal("Success", ShopCall("updateorders", ",""orderList"":""" & id & "_SI7"",""orderStatus"":""Processed"""))
        Assert.DoesNotContain("~_" & id & "~_", ShopCall("getorders", ",""orderStatus"":""Processed"""))
    End Sub

    <Fact>
    Public Sub Shopify_ProductsLocationsAndCustomers_AreListed()
        Put(Shop & "/products.json", "{""product"":{""title"":""Widget"",""variants"":[{""sku"":""P1"",""price"":""12.50""}]}}", ShopAuth)
        Put(Shop & "/locations.json", "{""location"":{""name"":""Main Street""}}", ShopAuth)
        Dim c As String = Put(Shop & "/customers.json", "{""customer"":{""email"":""cy@client.local"",""first_name"":""Cy""}}", ShopAuth)
        Assert.Matches("\{""count"":\d+\}", ShopCall("getproductcount", ",""csvFile"":""shopify.csv"""))
        Assert.StartsWith("Success~", ShopCall("exportproducts", ",""csvFile"":""shopify.csv"""))
        Assert.Contains("Main Street", ShopCall("getlocations", ""))
        Assert.Contains("cy@client.local", ShopCall("getcustomers", ",""usernameList"":""" & IdOf(c) & """"))
        ' checkconnection is expected to return the same {"count": body that the product count
        ' gives.
        Assert.StartsWith("{""count"":", ShopCall("checkconnection", ""))
    End Sub

    <Fact>
    Public Sub Shopify_UploadProducts_AddsTheSkusTheShopLacks_AndUpdatesTheOneItHas()
        ' Each call builds a fresh store, so this test's three parts never mix with the shared
        ' Store's P1 and P2.
        Dim folder As String = ReportServiceHost.NewStore("INSERT INTO Product (Part, Descr, Price1) VALUES ('SP1', 'Spanner', 9)",
            "INSERT INTO Product (Part, Descr, Price1) VALUES ('SP2', 'Socket', 4.5)", "INSERT INTO Product (Part, Descr, Price1) VALUES ('SP3', 'Sprocket', 7)")
        Put(Shop & "/products.json", "{""product"":{""title"":""Old name"",""variants"":[{""sku"":""SP1"",""price"":""1.00""}]}}", ShopAuth)
        ' SP1 is already on the shop and is updated; SP2 and SP3 are added. Read as added~updated,
        ' that gives Success~2~1. dbLocation and db in the extras point the call at this test's
        ' folder.
        Assert.Equal("Success~2~1", ShopCall("uploadproducts", ",""dbLocation"":""" & folder & """,""db"":""pbs.mdb"",""productList"":""SP1,SP2,SP3"",""addNewProducts"":true,""updateProducts"":true"))
        Using c As New Net.WebClient
            c.Headers(Net.HttpRequestHeader.Authorization) = ShopAuth
            Dim list As String = c.DownloadString(Shop & "/products.json?limit=250")
            ' The product keeps its SKU but takes the store's description and price: "Old name" at
            ' 1.00 becomes "Spanner" at 9.00, shown with two decimals.
            Assert.Contains("""title"":""Spanner"",""variants"":[{""price"":""9.00"",""sku"":""SP1""}]", list) : Assert.DoesNotContain("Old name", list)
            Assert.Contains("""sku"":""SP2""", list) : Assert.Contains("""title"":""Sprocket""", list)
        End Using
    End Sub

    <Fact>
    Public Sub Neto_NewOrder_ComesBackThroughGetOrders_ThenIsDispatched()
        Dim neto As String = "http://127.0.0.1:8193/do/WS/NetoAPI"
        Using c As New Net.WebClient
            ' The key header is set once and stays on the client. Only the action header changes
            ' for each of the following adds.
            c.Headers("NETOAPI_ACTION") = "AddOrder" : c.Headers("NETOAPI_KEY") = "neto_local"
            c.UploadString(neto, "{""Order"":[{""OrderID"":""N100"",""OrderStatus"":""New"",""DatePlaced"":""2024-03-10 10:00:00"",""ShipState"":""WA"",""GrandTotal"":""33.00"",""Username"":""ann"",""OrderLine"":[{""SKU"":""P1"",""Quantity"":""3""}]}]}")
            c.Headers("NETOAPI_ACTION") = "AddCustomer"
            c.UploadString(neto, "{""Customer"":[{""ID"":""9"",""Username"":""ann"",""EmailAddress"":""ann@client.local""}]}")
            c.Headers("NETOAPI_ACTION") = "AddItem"
            c.UploadString(neto, "{""Item"":[{""SKU"":""P1"",""Name"":""Old name""}]}")
            c.Headers("NETOAPI_ACTION") = "AddWarehouse"
            c.UploadString(neto, "{""Warehouse"":[{""WarehouseID"":""1"",""WarehouseReference"":""Main St"",""WarehouseName"":""Main"",""IsPrimary"":""True""}]}")
        End Using
        ' Requests to this service are tilde-separated text, not JSON. The function comes first,
        ' then the store host and the key, then the function's own arguments.
        Assert.Equal("Connection Successful ....", Call_("prs_netowebservice", "checkconnection~store.local~neto_local"))
        ' The arguments after the key are a from date, a to date and a state. The order placed
        ' 2024-03-10 10:00:00 in WA must come back with its date as 10/03/2024, between "~_"
        ' separators.
        Assert.Contains("~_N100~_New~_10/03/2024~_WA~_33.00", Call_("prs_netowebservice", "getorders~store.local~neto_local~01/03/2024~31/03/2024~WA"))
        Assert.Contains("ann@client.local", Call_("prs_netowebservice", "getcustomer~store.local~neto_local~ann"))
        Assert.Contains("Main St", Call_("prs_netowebservice", "getwarehouses~store.local~neto_local"))
        ' The status comes before the order list. Each entry pairs the Neto order id with an
        ' invoice id after "_".
        Assert.Equal("Success", Call_("prs_netowebservice", "updateorders~store.local~neto_local~Dispatched~N100_SI7"))
        ' With the state left empty and the order now Dispatched, N100 must be gone from the
        ' listing.
        Assert.DoesNotContain("N100", Call_("prs_netowebservice", "getorders~store.local~neto_local~01/03/2024~31/03/2024~"))
        ' A bad key with empty dates and state must give this fixed "!" message.
        Assert.Equal("!Error Getting Summary Data from NETO", Call_("prs_netowebservice", "getorders~store.local~badkey~~~"))
        ' product upload: the store's description goes to the item Neto has (P2 it lacks is left alone)
        Dim fields As String = "1^_PbsFld^_NetoFld^_NetoType^|1^_Descr^_Name^_0"
        ' The header row holds "1" and 14 filter names, which is 15 fields. The data row is "1"
        ' followed by 14 "^_" separators, which is also 15 fields, all empty after the first. "^|"
        ' separates the rows. The header and data rows must keep the same number of fields.
        Dim filters As String = "1^_LastModified^_GrpCode^_SubGroup^_PrefSupp^_PrefSupp2^_Brand^_Category^_Active^_PriceList^_CodeField^_UIDRange^_AltSuppCode^_DontUpdateStockFlag^_CheckExclList^|1" & String.Concat(Enumerable.Repeat("^_", 14))
        ' The empty argument after the key comes before the store folder. Success~1 counts the one
        ' item that was updated.
        Assert.Equal("Success~1", Call_("prs_netowebservice", "updateproducts~store.local~neto_local~~" & Store & "~" & fields & "~" & filters))
        Using c As New Net.WebClient
            c.Headers("NETOAPI_ACTION") = "GetItem" : c.Headers("NETOAPI_KEY") = "neto_local"
            Assert.Contains("""SKU"":""P1"",""Name"":""Widget""", c.UploadString(neto, "{""Filter"":{""SKU"":[""P1""]}}"))
        End Using
    End Sub

    <Fact>
    Public Sub Neto_UpdateProducts_PartNumberWithAnApostrophe_IsUpdated()
        Dim folder As String = ReportServiceHost.NewStore("INSERT INTO Product (Part, Descr, Price1) VALUES ('O''RING', 'Seal', 2)")
        Using c As New Net.WebClient
            c.Headers("NETOAPI_ACTION") = "AddItem" : c.Headers("NETOAPI_KEY") = "neto_local"
            c.UploadString("http://127.0.0.1:8193/do/WS/NetoAPI", "{""Item"":[{""SKU"":""O'RING"",""Name"":""Old name""}]}")
        End Using
        Dim filters As String = "1^_LastModified^_GrpCode^_SubGroup^_PrefSupp^_PrefSupp2^_Brand^_Category^_Active^_PriceList^_CodeField^_UIDRange^_AltSuppCode^_DontUpdateStockFlag^_CheckExclList^|1" & String.Concat(Enumerable.Repeat("^_", 14))
        ' Success~1 shows the item was found and updated even though its part code contains a
        ' quote character.
        Assert.Equal("Success~1", Call_("prs_netowebservice", "updateproducts~store.local~neto_local~~" & folder & "~1^_PbsFld^_NetoFld^_NetoType^|1^_Descr^_Name^_0~" & filters))
    End Sub

    <Fact>
    Public Sub Sms_SendPriceBalanceAndStats()
        Dim sms As String = "http://127.0.0.1:" & ReportServiceHost.StubPort + 5
        ' The balance is the last "~" field with its leading underscores trimmed. Val reads the
        ' number and gives 0 if there is none.
        Dim before As Double = Val(Call_("prs_smswebservice", "getbalance~" & sms & "~sms_user~sms_key").Split("~"c).Last.TrimStart("_"c))
        Assert.Contains("~_0.0770~_", Call_("prs_smswebservice", "getprice~" & sms & "~sms_user~sms_key~0400000001~d~STORE~Hi~c~~u1"))
        Dim sent As String = Call_("prs_smswebservice", "sendsms~" & sms & "~sms_user~sms_key~0400000001,0400000002~d~STORE~Your order is ready~c~~u2")
        ' Each message is priced at 0.0770, as getprice reports, so sending to two numbers costs
        ' 0.1540. The result lists a status for each number, separated by "|".
        Assert.Contains("0400000001:SUCCESS|0400000002:SUCCESS~_0.1540", sent)
        ' The balance must drop by 0.154, compared to two decimal places so that floating-point
        ' error does not matter.
        Assert.Equal(before - 0.154, Val(Call_("prs_smswebservice", "getbalance~" & sms & "~sms_user~sms_key").Split("~"c).Last.TrimStart("_"c)), 2)
        Assert.Contains("total_messages", Call_("prs_smswebservice", "getstats~" & sms & "~sms_user~sms_key"))
        Assert.Equal("!Invalid API Credentials...", Call_("prs_smswebservice", "getbalance~" & sms & "~sms_user~wrong"))
        ' A message with double quotes is sent too (after the balance check: it changes the balance).
        Assert.Contains("0400000003:SUCCESS", Call_("prs_smswebservice", "sendsms~" & sms & "~sms_user~sms_key~0400000003~d~STORE~Your ""order"" is ready~c~~u3"))
    End Sub

    <Fact>
    Public Sub Xero_TokenTenantsAndContactsExport()
        ' The token exchange has to run first: the Xero calls that follow depend on it having
        ' succeeded.
        Assert.Equal("Success", XeroCall("tokenexchange", ",""code"":""abc"",""redirectUri"":""http://127.0.0.1/cb"""))
        Assert.Contains("""tenantName"":""Local Store""", XeroCall("gettenants", ""))
        Assert.StartsWith("{""Status"":""OK""", XeroCall("getglcodes", ""))
        Assert.Equal("Success", XeroCall("xerobeginexportcontacts", ",""csvFile"":""xc.txt"""))
        ' Exporting is a two-step job. The begin call comes first, then the export with the same
        ' csvFile and a folder ending in "/".
        Assert.Equal("Success", XeroCall("xeroexportcontacts", ",""csvFile"":""xc.txt"",""fileLocation"":""" & Store & "/"""))
        Using c As New Net.WebClient
            c.Headers(Net.HttpRequestHeader.Authorization) = "Bearer test"
            Assert.Contains("""ContactNumber"":""T1""", c.DownloadString("http://127.0.0.1:8191/api.xro/2.0/Contacts"))
        End Using
        Assert.Equal("Success", XeroCall("resetsupplierbalances", ""))
        ' Supplier S1 started with Total 40 in the shared Store. After the reset its Total must
        ' read 0.
        Assert.Equal(0.0, CDbl(StoreData.Rows(Store & "/pbs.mdb", "SELECT Total FROM Supplier")(0)(0)))
    End Sub

    <Fact>
    Public Sub Xero_MonthsJournalsArePostedToTheStandIn_AndMarkedExported()
        Assert.Equal("Success", XeroCall("tokenexchange", ",""code"":""abc"",""redirectUri"":""http://127.0.0.1/cb"""))
        Dim month As String = ",""fromUID"":""0"",""toUID"":""9999"",""fromDate"":""2024-03-01"",""toDate"":""2024-03-31"""
        Assert.Equal("Success", XeroCall("xeropostjournals", month))
        Using c As New Net.WebClient
            c.Headers(Net.HttpRequestHeader.Authorization) = "Bearer test"
            ' The entry's debit of 110 goes up as +110 and its credit of 110 as -110, each line
            ' keeping the GLTrn Reference as its description.
            Assert.Contains("""journalLines"":[{""accountCode"":""1-1100"",""description"":""Daily Sales"",""lineAmount"":110,""taxType"":null},{""accountCode"":""4-1000"",""description"":""Daily Sales"",""lineAmount"":-110",
                            c.DownloadString("http://127.0.0.1:8191/api.xro/2.0/ManualJournals"))
        End Using
        ' Every GLTrn row in the shared Store must be marked Exported once the journals have
        ' posted.
        Assert.All(StoreData.Rows(Store & "/pbs.mdb", "SELECT Exported FROM GLTrn"), Sub(r) Assert.True(CBool(r(0))))
        Assert.Equal("Success", XeroCall("xeropostcijournals", month)) : Assert.Equal("Success", XeroCall("xeropostgimjournals", month))
        ' The CI and GIM posts must also report Success for the same range. Once the GLTrn rows
        ' are exported, the UID lookup is expected to begin with an idCount of 0.
        Assert.StartsWith("[{""idCount"":0,", XeroCall("getuidarray", month))
    End Sub

    ' A store of its own (its postings mark its GL exported), transactions in pbs.mdb: two account invoices and a cash sale of March 2024.
    Private Shared Function SalesStore() As String
        ' IE200 and IE201 are account invoices to T1 (PmtMethod '9'). IE202 is a POS cash sale to
        ' CASH of 50 plus 5 tax, 55 in total. Each call makes a new folder, so exported marks from
        ' one test never reach another.
        Return ReportServiceHost.NewStore(
            "INSERT INTO Customer (CustCode, Name) VALUES ('T1', 'Trade One')", "INSERT INTO Customer (CustCode, Name) VALUES ('CASH', 'Cash Sales')",
            "UPDATE GLInfo SET DateLocked = #01/Jan/2024#, SalesCtrl = '4-1000', FreightCtrl = '4-2000', LabourCtrl = '4-3000'", "UPDATE BusInfo SET defaulttax = 'A', Activated999 = False", "UPDATE PbsInfo SET TaxRateA = 10",
            "INSERT INTO Pbstrans (ID, InvNo, CustCode, BillTo, [Date], DueDate, GLCode, SubTotal, Total, PmtMethod, TrnType, GLStatus) VALUES ('IE200', '200', 'T1', 'T1', #08/Mar/2024#, #10/Mar/2024#, '4-1100', 100, 110, '9', 'IE', 'pbs')",
            "INSERT INTO Pbstrans (ID, InvNo, CustCode, BillTo, [Date], DueDate, GLCode, SubTotal, Total, PmtMethod, TrnType, GLStatus) VALUES ('IE201', '201', 'T1', 'T1', #09/Mar/2024#, #11/Mar/2024#, '4-1100', 200, 220, '9', 'IE', 'pbs')",
            "INSERT INTO Pbstrans (ID, InvNo, CustCode, BillTo, [Date], DueDate, GLCode, SubTotal, Parts, GST, Total, Tendered, PmtMethod, TrnType, GLStatus, EnteredFrom) VALUES ('IE202', '202', 'CASH', 'CASH', #12/Mar/2024#, #12/Mar/2024#, '4-1000', 50, 50, 5, 55, 55, '1', 'IE', 'pbs', 'POS')")
    End Function

    Private Shared Function XeroList(name As String) As String
        Using c As New Net.WebClient
            c.Headers(Net.HttpRequestHeader.Authorization) = "Bearer test"
            Return c.DownloadString("http://127.0.0.1:8191/api.xro/2.0/" & name)
        End Using
    End Function

    <Fact>
    Public Sub Xero_SalesInvoices_ArePostedWithTheirDateAndAccount()
        Dim folder As String = SalesStore()
        Assert.Equal("Success", XeroCall("tokenexchange", ",""code"":""abc"",""redirectUri"":""http://127.0.0.1/cb""", folder))
        ' The invoice dates pass through unchanged: IE200, dated 08 Mar and due 10 Mar, must
        ' arrive as 2024-03-08 and 2024-03-10 with number PBSIE200.
        Assert.Equal("Success", XeroCall("xeropostsales", ",""exportSales"":true", folder))
        Dim invoices As String = XeroList("Invoices")
        Assert.Contains("""DateString"":""2024-03-08"",""DueDateString"":""2024-03-10"",""InvoiceNumber"":""PBSIE200""", invoices)
        Assert.Contains("""InvoiceNumber"":""PBSIE201""", invoices)
        ' The lazy match ties the 4-1100 account code to the first code that follows PBSIE201,
        ' which is that invoice's own line.
        Assert.Matches("PBSIE201.*?""AccountCode"":""4-1100""", invoices)
    End Sub

    <Fact>
    Public Sub Xero_InitialiseAndCashSales_AfterSignIn_PostedOnce()
        Dim folder As String = SalesStore()
        ' Before any token exchange for this folder, initialise must be refused with the "Not
        ' authenticated" prefix.
        Assert.StartsWith("!xeroInitialise : Not authenticated", XeroCall("initialisexero", "", folder))
        Assert.Equal("Success", XeroCall("tokenexchange", ",""code"":""abc"",""redirectUri"":""http://127.0.0.1/cb""", folder))
        Assert.Equal("Success", XeroCall("initialisexero", "", folder))
        Dim cash As String = ",""cashCust"":""CASH"",""fromDate"":""2024-03-01"",""toDate"":""2024-03-31"""
        Assert.Equal("Success", XeroCall("xeropostcashsales", cash, folder))
        ' Splitting on the contact name gives one more piece than there are occurrences. Two
        ' pieces mean one cash-sale invoice, so posted > 1 means at least one was posted.
        Dim posted As Integer = XeroList("Invoices").Split({"Cash Sales (CASH)"}, StringSplitOptions.None).Length
        Assert.True(posted > 1)
        Assert.Equal("Success", XeroCall("xeropostcashsales", cash, folder))
        ' A second post over the same dates must add nothing, so the piece count stays as before.
        Assert.Equal(posted, XeroList("Invoices").Split({"Cash Sales (CASH)"}, StringSplitOptions.None).Length)
    End Sub

    <Fact>
    Public Sub Xero_PurchasesAndSupplierCreditNotes_ArePostedOnce_AndMarkedExported()
        Dim folder As String = ReportServiceHost.NewStore("INSERT INTO Supplier (SuppCode, Name) VALUES ('S1', 'Supplies Ltd')", "UPDATE BusInfo SET defaulttax = 'A'",
            "UPDATE PbsInfo SET TaxRateA = 10", "UPDATE GLInfo SET DateLocked = #01/Jan/2024#, PAPayableCtrl = '2-1500'")
        ' The purchase transactions go into pbo.mdb, not pbs.mdb. GI331 is entered with negative
        ' amounts to stand for a supplier credit.
        ReportServiceHost.Exec(folder & "/pbo.mdb",
            "INSERT INTO Pbstrans (ID, InvNo, SuppCode, BillTo, DueDate, GLCode, SubTotal, GST, Total, GLStatus) VALUES ('GI330', '330', 'S1', 'S1', #10/Mar/2024#, '5-1000', 100, 10, 110, 'pbs')",
            "INSERT INTO Pbstrans (ID, InvNo, SuppCode, BillTo, DueDate, GLCode, SubTotal, GST, Total, GLStatus) VALUES ('GI331', '331', 'S1', 'S1', #12/Mar/2024#, '5-1000', -50, -5, -55, 'pbs')")
        Assert.Equal("Success", XeroCall("tokenexchange", ",""code"":""abc"",""redirectUri"":""http://127.0.0.1/cb""", folder))
        Dim month As String = ",""fromUID"":""0"",""toUID"":""9999"",""fromDate"":""2024-03-01"",""toDate"":""2024-03-31"""
        Assert.Equal("Success", XeroCall("xeropostpurchases", month, folder))
        ' With isCredit set, the same call posts the negative GI331 instead of the bill GI330.
        Assert.Equal("Success", XeroCall("xeropostpurchases", month & ",""isCredit"":true", folder))
        Dim bills As String = XeroList("Invoices"), notes As String = XeroList("CreditNotes")
        Assert.Matches("""Name"":""Supplies Ltd \(S1\)""},[^}]*""InvoiceNumber"":""PBS330""[^}]*""UnitAmount"":""100""", bills)
        ' The credit note carries GI331's amount without its sign: the -50 subtotal is posted as a
        ' UnitAmount of 50.
        Assert.Matches("""Name"":""Supplies Ltd \(S1\)""},""CreditNoteNumber"":""PBS331""[^}]*""UnitAmount"":""50""", notes)
        ' Every Pbstrans row in pbo.mdb must be marked Exported after the two posts.
        Assert.All(StoreData.Rows(folder & "/pbo.mdb", "SELECT Exported FROM Pbstrans"), Sub(r) Assert.True(CBool(r(0))))
        Assert.Equal("Success", XeroCall("xeropostpurchases", month, folder))
        Assert.Equal("Success", XeroCall("xeropostpurchases", month & ",""isCredit"":true", folder))
        ' The piece counts after the repeat posts must match those from the first round, so
        ' neither PBS330 nor PBS331 was posted twice.
        Assert.Equal(bills.Split({"PBS330"}, StringSplitOptions.None).Length, XeroList("Invoices").Split({"PBS330"}, StringSplitOptions.None).Length)
        Assert.Equal(notes.Split({"PBS331"}, StringSplitOptions.None).Length, XeroList("CreditNotes").Split({"PBS331"}, StringSplitOptions.None).Length)
    End Sub

    <Fact>
    Public Sub Xero_Purchases_WithoutThePrepaymentCreditorsCode_AreRefused()
        ' This runs against the shared Store, which sets no PAPayableCtrl, unlike the store built
        ' in the purchases test. The call must stop with this message before posting anything.
        Assert.Equal("!Prepayment Creditors Control Code (PRETRANACCT) not set up in GL Codes", XeroCall("xeropostpurchases", ""))
    End Sub
End Class
