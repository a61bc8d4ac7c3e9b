' Runs the renneza SOAP operations end to end: each test calls the service through RennezaClient,
' then checks the reply and the rows or files the service left in the store or the site's log
' folder. xUnit makes a new instance per test, so each test gets a new QuasaNoStore and rewrites
' renneza.ini to point at it; sharing the renneza.ini collection keeps such classes from running
' in parallel. Request and Order build the DataSets that the availability and order calls take.
' RennezaDaoServiceTests reruns every test against the DAO page, changing the client's Url and
' access code in its own constructor, which runs after this one.
Imports System.IO

' 006: the trading partner's jobs over SOAP against RennezaService.asmx on the web host, on made-up
' store data (011's QuasaNoStore); the site's renneza.ini names the store's folder.
<Collection("renneza.ini")>
Public Class RennezaServiceTests
    ''' <summary>
    ''' Protected and not read-only so the DAO subclass can replace it in its constructor; each test
    ''' reads it at call time.
    ''' </summary>
    Protected Code As String = "ows"
    Private ReadOnly st As New QuasaNoStore()
    ''' <summary>
    ''' Field initialisers run before the constructor body, so the host is up before renneza.ini is
    ''' written.
    ''' </summary>
    Protected ReadOnly ws As New RennezaClient()
    Private ReadOnly site As String

    Public Sub New()
        Dim root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
        ' PEACH_RUN, when set, replaces the default run/web folder under the repo root, four
        ' levels above the test binaries.
        site = Path.Combine(If(Environment.GetEnvironmentVariable("PEACH_RUN"), root & "/run/web"), "sites/renneza")
        ' The ini holds only the store path and a line feed, and each new test overwrites the
        ' previous test's path.
        File.WriteAllText(Path.Combine(site, "renneza.ini"), st.Dir & vbLf)
    End Sub

    ''' <summary>
    ''' Every request is for client C1 with qohtype and requesttype 1; each part gets an id counting
    ''' from 1, brand BOS, no barcode and a quantity of 1, so Request("P1", "P2", "P9") gives three
    ''' rows with ids 1 to 3.
    ''' </summary>
    Private Shared Function Request(ParamArray parts() As String) As DataSet
        Dim ds As New DataSet
        Dim h As DataTable = ds.Tables.Add("Header")
        For Each c In {"clientid", "qohtype", "requesttype"} : h.Columns.Add(c) : Next
        h.Rows.Add("C1", "1", "1")
        Dim p As DataTable = ds.Tables.Add("PartsRequestTable")
        For Each c In {"id", "partno", "brand", "barcode", "qtyreqd"} : p.Columns.Add(c) : Next
        For i As Integer = 0 To parts.Length - 1 : p.Rows.Add(i + 1, parts(i), "BOS", "", "1") : Next
        Return ds
    End Function

    <Fact>
    Public Sub StatusAndOptionFlags()
        ' The status check needs only the access code; the two option rows are added after it and
        ' are read by the next two calls.
        Assert.True(ws.GetStatus(Code))
        st.Sql("insert into UserList (Field, [Value]) values ('option_POLDrariLorRRP', 'C')")
        st.Sql("insert into UserList (Field, [Value]) values ('option_POLDrariLorAvailStock', 'Y')")
        Assert.Equal("Price3", ws.GetRRPOption())
        Assert.True(ws.GetStockOption())
    End Sub

    <Fact>
    Public Sub GetCustomerByNameOrCode()
        ' The test expects a name fragment (Bay) and a code in lower case (c1) both to find a
        ' customer.
        Assert.Equal("C2", ws.GetCustomer(Code, "Bay").Rows(0)("CustAccount"))
        Assert.Equal("Jo Smith", ws.GetCustomer(Code, "c1").Rows(0)("Name"))
    End Sub

    ''' <summary>
    ''' The SKU column carries the product's UID, not its part code, so the part must already be in
    ''' the store.
    ''' </summary>
    Private Function Order(sku As String, qty As Integer) As DataSet
        Dim ds As New DataSet
        Dim t As DataTable = ds.Tables.Add("Parts")
        t.Columns.Add("SKU") : t.Columns.Add("ordQty")
        t.Rows.Add(st.Value("select UID from Product where Part='" & sku & "'"), qty)
        Return ds
    End Function

    <Fact>
    Public Sub AvailabilityGivesStockAndPricesAndLogsTheXml()
        ' P9 is given no stock or brand and is expected back with line return code 1.
        st.Sql("update Product set Brand='BOS', InStkQty=5, Descr='Brake pad' where Part='P1'")
        st.Sql("update Product set Brand='BOS', InStkQty=2 where Part='P2'")
        Dim logs As String = Path.Combine(site, "Logs/Renneza")
        Directory.CreateDirectory(logs)
        ' An empty LogXML.ini is created before the call and a response file is expected after it;
        ' the ini is deleted at once so later tests start without it.
        File.WriteAllText(logs & "/LogXML.ini", "")
        Dim res As DataSet = ws.availabilityrequest(Code, Request("P1", "P2", "P9"))
        File.Delete(logs & "/LogXML.ini")
        Assert.Equal("NewDataSet", res.DataSetName)
        ' The newest file by write time is taken as this call's log, since earlier tests may have
        ' left others in Response.
        Dim last As String = New DirectoryInfo(logs & "/Response").GetFiles().OrderBy(Function(f) f.LastWriteTimeUtc).Last().FullName
        Assert.Contains("<PartNo>P1</PartNo>", File.ReadAllText(last))
        ' Rows come back in request order: row 0 is P1, row 1 is P2 with its 2 in stock, and row 2
        ' is the unknown P9.
        Dim p1 As DataRow = res.Tables("PartsResponseTable").Rows(0)
        Assert.Equal(0L, p1("Lineitemreturncode"))
        Assert.Equal("P1", p1("PartNo"))
        Assert.Equal(5L, p1("QohLocal"))
        Assert.Equal(20.0, p1("Nett"))
        Assert.Equal(22.0, p1("List"))
        Assert.Equal(2L, res.Tables("PartsResponseTable").Rows(1)("QohLocal"))
        Assert.Equal(1L, res.Tables("PartsResponseTable").Rows(2)("Lineitemreturncode"))
    End Sub

    <Fact>
    Public Sub ReferenceFilePartIsPricedWhenTheOptionIsOn()
        ' With the reference file option on, a part found only in RefPart is expected to be priced
        ' from its PriceA, 40 here.
        st.Sql("insert into UserList (Field, [Value]) values ('option_POLDrariLorUseReferenceFile', 'Y')")
        st.Sql("insert into RefPart (Part, Brand, [Desc], PriceA, Cost) values ('RP7', 'BOS', 'Rotor', 40, 25)", "r")
        Dim p As DataRow = ws.availabilityrequest(Code, Request("RP7")).Tables("PartsResponseTable").Rows(0)
        Assert.Equal(0L, p("Lineitemreturncode"))
        Assert.Equal(40.0, p("Nett"))
    End Sub

    <Fact>
    Public Sub PartNumberAndSkuSearch()
        ' OE-77 is set on both P2 and RefPart's RP2; the SKU search by that OEM is expected to
        ' return P2 with its 4 in stock.
        st.Sql("update Product set OEM='OE-77', InStkQty=4 where Part='P2'")
        st.Sql("insert into RefPart (OEM, Part, [Desc], PriceA) values ('OE-77', 'RP2', 'Rotor', 40)", "r")
        Dim uid As String = st.Value("select UID from Product where Part='P2'")
        ' PartnoSearch's sku column is expected to hold the product's UID, compared as text.
        Assert.Equal(uid, CStr(ws.PartnoSearch(Code, "C1", "P2", False, "", False).Tables("PartsResponseTable").Rows(0)("sku")))
        Dim sku As DataRow = ws.SKUSearch(Code, "C1", "OE-77").Tables("PartsResponseTable").Rows(0)
        Assert.Equal("P2", sku("PartNo"))
        Assert.Equal(4L, sku("QohLocal"))
    End Sub

    <Fact>
    Public Sub CreateOrderFillsThePartList()
        ' UniqueId 77 is expected as the PartListNo of the rows written, which is how the lookup
        ' below finds P3.
        Assert.Equal("Success", ws.CreateOrder(Code, 77, "C1", "PO-1", "Jo Smith", {"1 Main St", "Town", "NSW"}, Order("P3", 2), "", "PC1"))
        Assert.Equal("P3", st.Value("select Part from PartList where PartListNo=77"))
    End Sub

    <Fact>
    Public Sub OnlineOrderPostsACustomerOrderAndLogsIt()
        st.Sql("update Product set InStkQty=5 where Part='P1'")
        Dim logs As String = Path.Combine(site, "Logs/Renneza")
        Directory.CreateDirectory(logs)
        File.WriteAllText(logs & "/LogXML.ini", "")
        ' Three of P1 at 20 each give the 60 Nett checked on the stock line; the reply is the
        ' packing slip number, which keys the CO transaction ID, the posting log entry and the
        ' order XML file.
        Dim slip As String = ws.CreatePeachOnlineOrder(Code, 5, "C2", "PO-9", "Bay Garage", {"", "", ""}, Order("P1", 3), "leave at door", "PC1")
        File.Delete(logs & "/LogXML.ini")
        Assert.True(Val(slip) > 0, slip)
        Assert.Equal("3", st.Value("select QtyOrdered from COInv where Part='P1'"))
        Assert.Equal("20", st.Value("select PriceOrdered from COInv where Part='P1'"))
        Assert.Equal("3", st.Value("select CustOrdQty from Product where Part='P1'"))
        ' The order is expected to raise CustOrdQty to 3 and leave InStkQty at 5.
        Assert.Equal("5", st.Value("select InStkQty from Product where Part='P1'"))
        Assert.Equal("CO" & slip, st.Value("select ID from StkTrans where Part='P1'", "o"))
        Assert.Equal("60", st.Value("select Nett from StkTrans where Part='P1'", "o"))
        Assert.Contains("C2 - Bay Garage", File.ReadAllText(st.Dir & "/DrariLor.LOG"))
        Assert.Contains("CO" & slip, File.ReadAllText(st.Dir & "/PBSPost.LOG"))
        Assert.True(File.Exists(logs & "/Orders/" & slip & ".xml"))
        ' A customer code with no match is expected to return error text in place of a slip
        ' number.
        Assert.StartsWith("!Error - No Matching Customer", ws.CreatePeachOnlineOrder(Code, 6, "C9", "", "", {"", "", ""}, Order("P1", 1), "", ""))
    End Sub

    <Fact>
    Public Sub OnlineOrderTaxesAGstFreePartAtItsOwnRate()
        ' With rate G at 10 and F at 0, P1 set to code F is expected to carry no sales tax on its
        ' CO transaction.
        st.Sql("update PBSInfo set TaxRateG=10, TaxRateF=0")
        st.Sql("update Product set TaxCode='F' where Part='P1'")
        Dim slip As String = ws.CreatePeachOnlineOrder(Code, 5, "C2", "PO-9", "Bay Garage", {"", "", ""}, Order("P1", 3), "", "PC1")
        Assert.Equal("0", st.Value("select SalesTax from PbsTrans where ID='CO" & slip & "'", "o"))
    End Sub

    <Fact>
    Public Sub OnlineSalesReportListsSalesInTheDateRange()
        ' an online order, its packing slip invoiced through 011's posting as 013 hands it on
        st.Sql("update Product set InStkQty=5 where Part='P1'")
        Dim slip As String = ws.CreatePeachOnlineOrder(Code, 5, "C2", "PO-9", "Bay Garage", {"", "", ""}, Order("P1", 3), "", "PC1")
        ' The dx text is two header lines and two part lines with ~_ between fields; the PackSlip
        ' field ties this invoice to the order above, with 3 of P1 at Nett 60, tax 6 and a total
        ' of 66.
        Assert.Equal("IE1", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_CustCode~_BillTo~_DueDate~_PbsDate~_PackSlip~_SubTotal~_SalesTax~_Total~_PbsUser~_BatchID~_InvType~_Paymethod~_InvPaid~_AdjustStock",
            "IE~_C2~_C2~_10/03/2026~_10/03/2026~_" & slip & "~_60~_6~_66~_admin~_7~_I~_0~_0~_1",
            "Part~_Desc~_Supp~_Ord~_Nett~_Price~_UnitCost~_TaxCode~_UID",
            "P1~_Part P1~_3~_3~_60~_20.004~_10~_G~_0"), "IE", st.Dir))
        ' This COInv row is supplied after the end of the range asked for, so only the OWS:5 sale
        ' is expected back.
        st.Sql("insert into COInv (CustCode, CustomerPart, DateSupplied, InvoiceNumber, Part, QtySupplied) values ('C2', 'OWS:6', #01/May/2026#, 'IN2', 'P2', 1)")
        Dim sales As DataTable = ws.getTradeConnectSales(Code, #3/1/2026#, #3/31/2026#).Tables("PartsResponseTable")
        Assert.Equal(1, sales.Rows.Count)
        Assert.Equal("OWS:5", sales.Rows(0)("OWSID"))
        Assert.Equal(#3/10/2026#, sales.Rows(0)("InvoiceDate"))
        Assert.Equal(20.0, sales.Rows(0)("Price"))
    End Sub

    <Fact>
    Public Sub PartListUpdateAndDataRead()
        ' The header and the line are split by ~| and their fields by ~_; the reply is the new
        ' part list number, read with Val.
        Dim no As String = ws.UpdatePartList("hdr~|0~_Q1~_1~_P2~_Rotor~_BOS~_SUP1~_2~_30~_27~_~_15~_PC1", st.Dir)
        Assert.Equal("27", st.Value("select Nett from PartList where PartListNo=" & Val(no) & " and Part='P2'"))
        ' Month([Date]) is compared as text, so the expected value is 3 with no leading zero.
        Assert.Equal("3", st.Value("select Month([Date]) from PartList where PartListNo=" & Val(no))) ' the store's date, 10 March
        Assert.Equal("C2", ws.GetPBSData("select CustCode from Customer where [Name]='Bay Garage'", "Customer", st.Dir).Tables(0).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub CustomerPricing()
        st.Sql("insert into CustPrce (CustCode, Part, Price) values ('C1', 'P3', 12.5)")
        Dim t As DataTable = ws.GetProductPriceDS("select * from Product where Part='P3'", "Product", st.Dir, "C1", 10).Tables(0)
        Assert.Equal(12.5, CDbl(t.Rows(0)("CustomerPrice")))
    End Sub

    <Fact>
    Public Sub CustomerPricingByTheV12Method()
        ' special prices on two parts of one brand: P3's row is not the last one read
        st.Sql("insert into UserList (Field, [Value]) values ('option_POLRennezaPriceV12', 'Y')")
        ' The two CustPrce rows share brand BOS, so the check shows the price kept is P3's own row
        ' and not whichever row is read last.
        st.Sql("update Product set Brand='BOS' where Part='P3'")
        st.Sql("insert into CustPrce (CustCode, Part, Brand, Price) values ('C1', 'P3', 'BOS', 12.5)")
        st.Sql("insert into CustPrce (CustCode, Part, Brand, Price) values ('C1', 'P9', 'BOS', 30)")
        Dim t As DataTable = ws.GetProductPriceDS("select * from Product where Part='P3'", "Product", st.Dir, "C1", 10).Tables(0)
        Assert.Equal(12.5, CDbl(t.Rows(0)("CustomerPrice")))
    End Sub

    <Fact>
    Public Sub CustomerPricingByTheV12MethodReportsADatabaseError()
        ' a store database without the future price column: no price is worked out, and no order is taken
        st.Sql("insert into UserList (Field, [Value]) values ('option_POLRennezaPriceV12', 'Y')")
        st.Sql("insert into CustPrce (CustCode, Part, Price) values ('C1', 'P3', 12.5)")
        ' With Future1 dropped, both the price lookup and the order are expected to report failure
        ' by a leading !.
        st.Sql("alter table Product drop column Future1")
        Assert.StartsWith("!", ws.GetProductPriceDS("select * from Product where Part='P3'", "Product", st.Dir, "C1", 10).DataSetName)
        Assert.StartsWith("!", ws.CreatePeachOnlineOrder(Code, 5, "C1", "PO-9", "Jo Smith", {"", "", ""}, Order("P3", 1), "", "PC1"))
    End Sub

    <Fact>
    Public Sub OnlineOrderTakesTheCustomerRebateByTheV12Method()
        ' the store gives rebates (Rebate.txt), as the other method takes them: 5 off 20.00
        st.Sql("insert into UserList (Field, [Value]) values ('option_POLRennezaPriceV12', 'Y')")
        ' Rebate 5 with Rebate.txt present is expected to take 5 percent off P1's 20, giving 19.
        st.Sql("update Customer set Rebate=5 where CustCode='C2'")
        File.WriteAllText(st.Dir & "/Rebate.txt", "")
        ws.CreatePeachOnlineOrder(Code, 5, "C2", "PO-9", "Bay Garage", {"", "", ""}, Order("P1", 3), "", "PC1")
        Assert.Equal("19", st.Value("select PriceOrdered from COInv where Part='P1'"))
    End Sub

    <Fact>
    Public Sub WrongAccessCodeIsRefused()
        ' A wrong access code is reported in the DataSetName, not by a SOAP fault.
        Assert.Equal("!Invalid AccessCode", ws.availabilityrequest("nope", Request("P1")).DataSetName)
    End Sub
End Class

' The same jobs through the classic-DAO class (RennezaData) behind RennezaDaoService.asmx.
<Collection("renneza.ini")>
Public Class RennezaDaoServiceTests
    Inherits RennezaServiceTests

    ''' <summary>
    ''' Runs after the base constructor, so the store exists, renneza.ini is written and the client
    ''' is built before only the page name in the Url is switched.
    ''' </summary>
    Public Sub New()
        ws.Url = ws.Url.Replace("RennezaService", "RennezaDaoService")
        Code = "ACCESS_CODE_PLACEHOLDER"
    End Sub
End Class
