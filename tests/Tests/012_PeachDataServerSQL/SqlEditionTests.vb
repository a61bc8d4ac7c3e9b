' Each test builds its own SqlEditionStore, a fresh data folder seeded with customers C1 and C2,
' products P1 to P3 (Price1 20, CurrCost 10) and supplier SUP1. It then changes the data through
' Sql, which goes through the QuasaNo engine and asserts "Success". Next it sends one job through
' S, which forwards the string array to the SQL edition's getFunction in that store's own
' application domain. Answers are read either with Cell on the dx text or with Value on a query.
' Tests that call WebHost.EnsureStarted need the web host running before the store's engine sends
' its first request.
Imports System.IO

' Jobs of 012's getFunction on its OleDb branch (SQLConnection.ini naming oledb), as 013 forwards them.
Public Class SqlEditionTests

    ' One field of a dx answer: rows split on "~|", fields on "~_".
    Private Shared Function Cell(dx As String, row As Integer, col As Integer) As String
        ' Split keeps empty fields, so field indexes stay aligned even when values are blank. Row
        ' 0 is the header row; in a getpbsdatadx answer, row 0 field 0 is the row count and each
        ' data row starts with its row number, so query column n is field n. In
        ' "2~_CustCode~_Phone~|1~_C2~_777", Cell(dx, 1, 1) is "C2". An index past the end throws
        ' and fails the test.
        Return dx.Split({"~|"}, StringSplitOptions.None)(row).Split({"~_"}, StringSplitOptions.None)(col)
    End Function

    <Fact>
    Public Sub GenericWriteThenReadGoThroughTheConnection()
        Dim st As New SqlEditionStore()
        ' The row with UID 0 comes back as a new customer C3 with phone 555, while the row with
        ' UID 2 lands on C2 with phone 777, as the read below shows.
        Assert.Equal("Success", st.S("updatepbsdatadx", "UID~_CustCode~_Phone~|0~_C3~_555~|2~_C2~_777", "Customer", st.Dir, "p"))
        ' The filter CustCode>'C1' leaves out C1, and the order puts C2 before C3; the leading "2"
        ' is the count of rows returned.
        Assert.Equal("2~_CustCode~_Phone~|1~_C2~_777~|2~_C3~_555", st.S("getpbsdatadx", "select CustCode, Phone from Customer where CustCode>'C1' order by CustCode", st.Dir, "p"))
    End Sub

    <Fact>
    Public Sub InvoiceAfterGoodsInShowsInStktransAndProduct()
        Dim st As New SqlEditionStore()
        ' The OleDb branch reads every table from pbs.mdb (OleDBSingleDB), so the data is not split into pbo.mdb.
        st.Sql("update BusInfo set Activated999=false")
        ' Goods in: 5 of P1 at a nett cost of 10 each (subtotal 50, tax 5, total 55). The answer
        ' is the new document's ID, GI1; the job takes the transaction text, its type and the data
        ' folder.
        Assert.Equal("GI1", st.S("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_SuppCode~_DueDate~_PbsDate~_InvNo~_SubTotal~_SalesTax~_Total~_PBSUser~_BatchID",
            "GI~_SUP1~_10/03/2026~_10/03/2026~_INV100~_50~_5~_55~_admin~_1",
            "Part~_Desc~_Supp~_Ord~_Nett~_PreTax~_SalesTax~_Price1~_UID",
            "P1~_Part P1~_5~_5~_10~_50~_5~_20~_0"), "GI", st.Dir))
        ' Invoice of 2 of P1 at 20 each (subtotal 40, tax 4, total 44), with AdjustStock 1; the
        ' answer is the invoice ID, IE1.
        Assert.Equal("IE1", st.S("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_CustCode~_DueDate~_PbsDate~_PackSlip~_SubTotal~_SalesTax~_Total~_PbsUser~_BatchID~_InvType~_Paymethod~_InvPaid~_AdjustStock",
            "IE~_C1~_10/03/2026~_10/03/2026~_A100~_40~_4~_44~_admin~_7~_I~_0~_0~_1",
            "Part~_Desc~_Supp~_Ord~_Nett~_Price~_UnitCost~_TaxCode~_UID",
            "P1~_Part P1~_2~_2~_40~_20~_10~_G~_0"), "IE", st.Dir))
        ' 5 received less 2 invoiced leaves 3 in stock.
        Assert.Equal("3", Cell(st.S("getpbsdatadx", "select InStkQty from Product where Part='P1'", st.Dir, "p"), 1, 1))
        Dim trans As String = st.S("getpbsdatadx", "select Id, Supp from Stktrans order by UID", st.Dir, "p")
        ' Row 0 field 0 is the count, 2, so there is one Stktrans row per document line; Supp
        ' holds the line quantity, 5 for GI1 and 2 for IE1.
        Assert.Equal({"2", "GI1", "5", "IE1", "2"}, {Cell(trans, 0, 0), Cell(trans, 1, 1), Cell(trans, 1, 2), Cell(trans, 2, 1), Cell(trans, 2, 2)})
        ' each document's lines with the product's details
        Dim gi As String = st.S("getstktransproductdx", "GI1", "", st.Dir)
        ' Arguments are the document ID, an empty string and the data folder.
        Dim ie As String = st.S("getstktransproductdx", "IE1", "", st.Dir)
        ' Fields 1, 3, 52 and 59 give part, description, quantity and document ID; field 7 shows
        ' 3, which is P1's stock after both postings.
        Assert.Equal({"P1", "Part P1", "5", "GI1", "3"}, {Cell(gi, 1, 1), Cell(gi, 1, 3), Cell(gi, 1, 52), Cell(gi, 1, 59), Cell(gi, 1, 7)})
        Assert.Equal({"P1", "2", "IE1"}, {Cell(ie, 1, 1), Cell(ie, 1, 52), Cell(ie, 1, 59)})
    End Sub

    <Fact>
    Public Sub ProductLookupGivesPriceAndPackingDetails()
        Dim st As New SqlEditionStore()
        ' A packing row for P1 with an outer of 12 units, so the packing details have something to
        ' show.
        st.Sql("insert into ProdPack (Part, UnitQty, OuterQty) values ('P1', 1, 12)")
        ' Arguments: part, an empty string, folder, customer C1, another empty string, "false" and
        ' "1".
        Dim dx As String = st.S("getspecificproductdx", "P1", "", st.Dir, "C1", "", "false", "1")
        Assert.Equal("P1", Cell(dx, 1, 1))
        ' P1's Price1 of 20, formatted with two decimals.
        Assert.Equal("20.00", Cell(dx, 1, 22))
        Assert.StartsWith("{", Cell(dx, 1, 66))
        ' Field 66 is a text starting with "{" that carries the outer quantity of 12 from
        ' ProdPack.
        Assert.Contains("12", Cell(dx, 1, 66))
    End Sub

    <Fact>
    Public Sub ReferencePriceSearchReadsTheReferenceFile()
        Dim st As SqlEditionStore = QuasaNoJobTests.ServerStore(New SqlEditionStore())
        ' Arguments: the criteria, the area PER, folder, a row count of 10, then the same trailing
        ' values as the other price jobs.
        Dim dx As String = st.S("getproductpricerefdx", "Part='R100'", "PER", st.Dir, "10", "", "false", "1")
        ' Field 11 lists the quantity in each area and their total: 5 + 0 + 12 = 17.
        Assert.Equal({"R100", "BRI:5,MEL:0,PER:12,Total:17"}, {Cell(dx, 1, 1), Cell(dx, 1, 11)})
        ' no count asked for: the default number of rows
        Assert.Equal("R100", Cell(st.S("getproductpricerefdx", "Part='R100'", "PER", st.Dir, "0", "", "false", "1"), 1, 1))
    End Sub

    <Fact>
    Public Sub SpecialPriceGoesToItsCustomerOnly()
        Dim st As New SqlEditionStore()
        st.Sql("insert into CustPrce (CustCode, Part, Price) values ('C1', 'P1', 15)")
        ' Only C1 has a CustPrce row, so C1 gets 15.00 while C2 falls back to Price1, 20.00. Field
        ' 8 is the price.
        Assert.Equal("15.00", Cell(st.S("getproductpricedx", "Product.Part = 'P1'", "", st.Dir, "10", "C1", "false", "1"), 1, 8))
        Assert.Equal("20.00", Cell(st.S("getproductpricedx", "Product.Part = 'P1'", "", st.Dir, "10", "C2", "false", "1"), 1, 8))
    End Sub

    <Fact>
    Public Sub SupplierOrderFillsUpToTheChosenLevel()
        Dim st As New SqlEditionStore()
        ' With a minimum of 4, a maximum of 10 and 1 in stock, both order levels can be checked in
        ' one setup.
        st.Sql("update Product set MinLvlQty=4, MaxLvlQty=10, PrefSupp='SUP1', InStkQty=1 where Part='P1'")
        ' Up to minimum: 4 - 1 = 3; up to maximum: 10 - 1 = 9. Field 42 of the first line holds
        ' the order quantity.
        Assert.Equal("3", Cell(st.S("generateorderdx", "GenerateType~_SuppCode~_UpToMin~|1~_SUP1~_True", "", st.Dir), 1, 42))
        Assert.Equal("9", Cell(st.S("generateorderdx", "GenerateType~_SuppCode~_UpToMax~|1~_SUP1~_True", "", st.Dir), 1, 42))
    End Sub

    <Fact>
    Public Sub NewPeriodMovesTheDateAndMarksTheLastTransaction()
        Dim st As New SqlEditionStore()
        ' A Stktrans row is added so that max(UID) below has a value to compare with LastMthUID.
        st.Sql("insert into Stktrans (Part, TrnType) values ('P1', 'GI')")
        Assert.Equal("Success", st.S("setnewperiod", st.Dir))
        Dim info As String = st.S("getpbsdatadx", "select PbsDate, PeriodNo from Info", st.Dir, "p")
        ' The store's period date of 10 Mar 2026 moves to the first of the next month, and
        ' PeriodNo becomes 4.
        Assert.Equal({"01/04/2026", "4"}, {Cell(info, 1, 1), Cell(info, 1, 2)})
        ' The new period records the highest Stktrans UID in BusInfo.LastMthUID.
        Assert.Equal(st.Value("select max(UID) from Stktrans"), st.Value("select LastMthUID from BusInfo"))
    End Sub

    <Fact>
    Public Sub LicenceCheckRefusesUnlicensedData()
        Dim st As New SqlEditionStore()
        ' The store's licence number 12345678 is refused; the other arguments are a machine name
        ' and a user name.
        Assert.Equal("!Incorrect licence number", st.S("checkv12licence", st.Dir, "pc1", "user1"))
    End Sub

    <Fact>
    Public Sub LicenceRefreshAsksTheLicenceServerWhichRefuses()
        ' The refresh sends requests to the web host, so the host has to be up before the store's
        ' engine starts.
        WebHost.EnsureStarted()
        Dim st As New SqlEditionStore()
        st.Sql("update BusInfo set PBSCustCode='ACME1'")
        Dim log As String = Path.Combine(st.WebRun, "nginx/access.log")
        ' Licence requests already in the access log are counted first, so that only this job's
        ' requests are measured.
        Dim asked As Integer = File.ReadAllLines(log).Count(Function(l) l.Contains("/licence/"))
        Assert.StartsWith("!Not Updated", st.S("updatev12licence", st.Dir, ""))
        ' The refused refresh makes exactly two requests under /licence/.
        Assert.Equal(asked + 2, File.ReadAllLines(log).Count(Function(l) l.Contains("/licence/")))
    End Sub

    <Fact>
    Public Sub NextInvoiceNumberFollowsTheStoredOne()
        Dim st As New SqlEditionStore()
        st.Sql("update Info set InvoiceNo=41")
        st.Sql("update BusInfo set Prefix='INV'")
        ' Stored invoice number 41 plus one, with the BusInfo prefix: "INV" & 42 gives "INV42".
        Assert.Equal("INV42", st.S("getnextnumberseriesdx", "IE", "", st.Dir))
    End Sub

    <Fact>
    Public Sub RebalanceClearsForwardStockWithNoLaterTransactions()
        Dim st As New SqlEditionStore()
        st.Sql("update Product set FwdIEQty=5, FwdIEVal=50 where Part='P1'")
        ' The rebalance date is the store's period date; P1 has no transactions at all, so its
        ' forward figures have nothing to keep them.
        Assert.Equal("Success", st.S("rebalanceproducts", "10/03/2026", st.Dir))
        Assert.Equal("0", st.Value("select FwdIEQty from Product where Part='P1'"))
    End Sub

    <Fact>
    Public Sub ReconciliationCountsAStocktakeOnItsOwn()
        Dim st As New SqlEditionStore()
        ' The Sql call writes to the "o" database: a stocktake line of 4 dated 5 March, before the
        ' reconciliation date.
        st.Sql("insert into Stktrans (ID, Part, TrnType, Supp, Nett, DueDate) values ('ST1', 'P1', 'ST', 4, 40, #05/Mar/2026#)", "o")
        Assert.Equal("Success", st.S("calcproductreconciliation", "10/03/2026", st.Dir))
        ' The stocktake's 4 goes to STQty.
        Assert.Equal("4", st.Value("select STQty from Product where Part='P1'"))
    End Sub

    <Fact>
    Public Sub PartIsNotMergedIntoItself()
        Dim st As New SqlEditionStore()
        ' An old and new part that are the same gets an answer starting with "!".
        Assert.StartsWith("!", st.S("changepartnumber", "P1", "P1", "1", st.Dir))
        ' P1 is still there exactly once, so nothing was merged or removed.
        Assert.Equal("1", st.Value("select count(*) from Product where Part='P1'"))
    End Sub

    <Fact>
    Public Sub MonthlySalesReportHoldsTheMonthsSales()
        Dim st As New SqlEditionStore()
        st.Sql("update BusInfo set Activated999=false")
        st.Sql("insert into PbsTrans (ID, DueDate) values ('IE1', #10/Mar/2026#)")
        st.Sql("insert into Stktrans (ID, Part, Supp) values ('IE1', 'P1', 5)")
        ' GetDataByMonth is called directly in the test's own domain, not through S, so the
        ' culture that F sets inside the engine has to be set here.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        ' The range runs 1 Apr 2025 to 31 Mar 2026 and takes in the sale dated 10 Mar 2026; m1 and
        ' m2 start as zero columns for the job to fill.
        Dim ds As DataSet = New PeachDataServerSQL.WelriNia().GetDataByMonth("select stktrans.part, product.descr as name, product.grpcode, product.subgroup,0 as m1,0 as m2 from stktrans, pbstrans, product" &
            " where stktrans.id = pbstrans.id and stktrans.part = product.part and pbstrans.duedate >= #01/Apr/2025# and pbstrans.duedate <= #31/Mar/2026#" &
            " group by stktrans.part, product.descr, product.grpcode, product.subgroup", st.Dir, "", "qty sold", "part", "")
        ' The 5 sold on IE1 is put in the m1 column of P1's row.
        Assert.Equal("5", ds.Tables(0).Rows(0)("m1").ToString())
    End Sub

    <Fact>
    Public Sub NewPeriodWithoutTransactionsMovesOneMonth()
        Dim st As New SqlEditionStore()
        ' With no Stktrans rows, the job still succeeds.
        Assert.Equal("Success", st.S("setnewperiod", st.Dir))
        ' The period still moves on one month, to period 4.
        Assert.Equal("4", st.Value("select PeriodNo from Info"))
    End Sub

    <Fact>
    Public Sub CostPlusPriceWithTaxIncludedPricesIsCalculated()
        Dim st As New SqlEditionStore()
        st.Sql("update PBSInfo set GSTIncPrice=true")
        st.Sql("update Customer set PriceLvl='X25' where CustCode='C1'")
        ' Level X25 on C1 with tax-inclusive prices: CurrCost 10 plus 25% gives 12.50.
        Assert.Equal("12.50", Cell(st.S("getproductpricedx", "Product.Part = 'P1'", "", st.Dir, "10", "C1", "false", "1"), 1, 8))
    End Sub

    <Fact>
    Public Sub LocationsBuiltWithoutValidationLeaveAnEmptyLocation()
        Dim st As New SqlEditionStore()
        st.Sql("update Product set InStkQty=5 where Part='P1'")
        ' The options text is a one-field header row and a value row: ValidLcn, false.
        Assert.Equal("Success", st.S("initialiseproductlocations", st.Dir, "ValidLcn~|false"))
        ' P1 has stock but ends with an empty Location.
        Assert.Equal("", st.Value("select Location from Product where Part='P1'"))
    End Sub

    <Fact>
    Public Sub CatalogueSearchShowsStockStatusAndKeepsItsLimitPastASpecialPrice()
        Dim st As New SqlEditionStore()
        st.Sql("update Product set InStkQty=5 where Part='P1'")
        st.Sql("insert into CustPrce (CustCode, Part, Price) values ('C1', 'P1', 15)")
        ' The search text is "P"; the count of "0" asks for the default limit, and C1 has a
        ' special price on P1.
        Dim rows() As String = st.S("getcatproductpricedx", "P", "", "", "", "", "", st.Dir, "0", "C1", "false", "1").Split({"~|"}, StringSplitOptions.None)
        ' The header row plus the three products give four rows, so C1's special price does not
        ' cut the list short. Field 12 of P1's row is "Y" with 5 in stock.
        Assert.Equal({"4", "Y"}, {rows.Length.ToString(), Cell(rows(1), 0, 12)})
    End Sub

    <Fact>
    Public Sub MatrixLevelFromAnotherLevelChangesTheTargetPrice()
        Dim st As New SqlEditionStore()
        ' P1 goes into group G1, with Price2 20 and Price3 15, so a change to Price3 can be seen.
        st.Sql("update Product set GrpCode='G1', Price2=20, Price3=15 where Part='P1'")
        ' A matrix row for code M1 covering group G1 with no subgroup, entry B0.
        st.Sql("insert into CustPrce (CustCode, [Group], SubGroup, Disc) values ('M1', 'G1', '', 'B0')")
        ' The job returns an empty string when it runs through.
        Assert.Equal("", st.S("setpricefrommatrix", st.Dir, "100", "", "", "", "", "", "", "M1", "", "", ""))
        ' Price3 now holds Price2's 20.
        Assert.Equal("20", st.Value("select Price3 from Product where Part='P1'"))
    End Sub

    <Fact>
    Public Sub OrderFileLineOfTwelveColumnsIsPriced()
        Dim st As SqlEditionStore = QuasaNoJobTests.ServerStore(New SqlEditionStore())
        ' The line has 12 fields: 1, R100, three empties, 7, 7 and five more empties added by
        ' Repeat. It is checked against area BRI.
        Dim dx As String = st.S("getproductrefstatus", "Lne~_Part~|1~_R100~_~_~_~_7~_7" & String.Concat(Enumerable.Repeat("~_", 5)), "BRI", "", st.Dir, "false")
        ' Field 3 reads "Ref part" once trimmed, and field 5 holds the price 12.
        Assert.Equal({"Ref part", "12"}, {Cell(dx, 1, 3).Trim(), Cell(dx, 1, 5)})
    End Sub

    <Fact>
    Public Sub LastMonthsReceiptIsNotPostedBackWhenPriorTransactionsAreOff()
        Dim st As New SqlEditionStore()
        ' A receipt of 10 from C2 dated 20 Feb 2026, under the period date 10 Mar 2026, with
        ' PriorPeriodCR set to true. The line has an empty ID.
        Dim cr As String = st.S("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_CustCode~_DueDate~_PbsDate~_Received~_Discount~_PmtType~_PBSUser~_BatchID~_PriorPeriodCR",
            "CR~_C2~_20/02/2026~_10/03/2026~_10~_0~_1~_admin~_3~_true", "ID~_Amount~_Apply~_UID", "~_10~_0~_0"), "CR", st.Dir)
        Assert.StartsWith("CR1", cr)
        ' The answer starts with the receipt ID and does not carry PriorPeriodCR.
        Assert.DoesNotContain("PriorPeriodCR", cr)
    End Sub

    <Fact>
    Public Sub SpreadsheetRowStartingWithAnEmptyCellKeepsItsColumns()
        Dim st As New SqlEditionStore()
        Dim sheet As String = Path.Combine(st.Dir, "import.xlsx")
        Dim ef As New GemBox.Spreadsheet.ExcelFile
        ' Only cell (0, 1) is filled, so the first column of the only row is empty.
        ef.Worksheets.Add("Sheet1").Cells(0, 1).Value = "B"
        ef.Save(sheet)
        ' The empty first cell comes back as an empty field before "~_B".
        Assert.Equal("~_B", st.S("readexcelfiledx", sheet))
    End Sub

    <Fact>
    Public Sub ProductSearchGivesPackSizeAndNotesUnderTheirHeaders()
        Dim st As New SqlEditionStore()
        st.Sql("update Product set PackSize='BOX 10', Notes='Keep dry' where Part='P1'")
        ' Arguments: the criteria, two empty strings, folder and a count of "0".
        Dim dx As String = st.S("getproductsearchdx", "Part='P1'", "", "", st.Dir, "0")
        ' The header row names field 12 packsize, and the values below sit under their headers.
        Assert.Equal("packsize", Cell(dx, 0, 12))
        Assert.Equal("BOX 10", Cell(dx, 1, 12))
        Assert.Equal("Keep dry", Cell(dx, 1, 13))
    End Sub

    <Fact>
    Public Sub PostDataGivesAsManyRecordsAsTheLimit()
        Dim st As New SqlEditionStore()
        Dim lines As New List(Of String)
        For uid = 1 To 3
            ' Each line is a date and time, two spaces, the UID padded to 10 characters, then
            ' "post n".
            lines.Add("10/03/2026 09:00:00  " & CStr(uid).PadRight(10) & "post " & uid)
        Next
        File.WriteAllLines(st.Dir & "\pbspost.log", lines)
        ' Asks for the log from record 1 with a limit of 2; the split takes either line ending and
        ' drops empty lines.
        Dim got() As String = st.S("getpbspostdata", st.Dir, "pbspost.log", "1", "2").Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(2, got.Length)
        ' The second record returned is the log's second line.
        Assert.EndsWith("post 2", got(1))
    End Sub

    <Fact>
    Public Sub RenamedCustomerStaysThePriceSourceOfOthers()
        Dim st As New SqlEditionStore()
        st.Sql("update Customer set PriceAS='C1' where CustCode='C2'")
        ' Renaming C1 to C5 also has to update the PriceAS of every customer that takes its prices
        ' from C1.
        Assert.Equal("Success", st.S("changecustcode", "C1", "C5", "0", st.Dir))
        Assert.Equal("C5", st.Value("select PriceAS from Customer where CustCode='C2'"))
    End Sub

    <Fact>
    Public Sub CustomerOrderKeepsItsPayDate()
        Dim st As New SqlEditionStore()
        ' An order for 2 of P1 at 20 with PayDays 30 and PayDate 09/04/2026. The answer is the
        ' packing slip number.
        Dim slip As String = st.S("updatecustomerorderdx", QuasaNoStore.Dx(
            "UID~_CustCode~_BillTo~_DelName~_DelAd1~_DelAd2~_DelAd3~_PackSlip~_OrderNo~_DueDate~_Reference~_SalesMan~_Courier~_ConNote~_Cartons~_Weight~_Message~_Freight~_Area~_Status~_UserID~_Paid~_Tendered~_Change~_InvoicedBy~_PackedBy~_CheckedBy~_CashDiscRate~_CashDiscAmount~_CommRate~_CommAmount~_PayDays~_PayDate~_DeptCode~_GLCode",
            "0~_C1~_C1~_~_~_~_~_~_ORD1~_10/03/2026~_~_~_~_~_~_~_~_0~_~_Final~_admin~_0~_0~_0~_~_~_~_~_~_~_~_30~_09/04/2026~_~_",
            "RecordCount~_Part~_RefPart~_Description~_Status~_Ord~_Supp~_RefPrice~_Disc~_Price~_Total~_UID",
            "1~_P1~_~_Part P1~_ORD~_2~_2~_20~_~_20~_40~_0"), st.Dir)
        ' The order's Pbstrans row in "o" has ID "CO" followed by the slip number. 10 Mar plus 30
        ' days is 9 Apr, and that date is kept.
        Assert.Equal("09/04/2026", CDate(st.Value("select PayDate from Pbstrans where ID='CO" & slip & "'", "o")).ToString("dd/MM/yyyy"))
    End Sub

    <Fact>
    Public Sub ConsignmentBackorderRepostAddsTheMissingAreaRow()
        Dim st As New SqlEditionStore()
        ' Consignment is switched on with warehouse MAIN, so orders touch ProdCsgn.
        st.Sql("update Info set CsgnYN=true, CsgnWH='MAIN'")
        ' Builds and posts an order for 2 of P1, given a slip number (empty for a new one) and a
        ' line UID (0 for a new line).
        Dim co = Function(slip As String, uid As String) st.S("updatecustomerorderdx", QuasaNoStore.Dx(
            "UID~_CustCode~_BillTo~_DelName~_DelAd1~_DelAd2~_DelAd3~_PackSlip~_OrderNo~_DueDate~_Reference~_SalesMan~_Courier~_ConNote~_Cartons~_Weight~_Message~_Freight~_Area~_Status~_UserID~_Paid~_Tendered~_Change~_InvoicedBy~_PackedBy~_CheckedBy~_CashDiscRate~_CashDiscAmount~_CommRate~_CommAmount~_PayDays~_PayDate~_DeptCode~_GLCode",
            "0~_C1~_C1~_~_~_~_~_" & slip & "~_ORD1~_10/03/2026~_~_~_~_~_~_~_~_0~_~_Final~_admin~_0~_0~_0~_~_~_~_~_~_~_~_~_~_~_",
            "RecordCount~_Part~_RefPart~_Description~_Status~_Ord~_Supp~_RefPrice~_Disc~_Price~_Total~_UID",
            "1~_P1~_~_Part P1~_ORD~_2~_2~_20~_~_20~_40~_" & uid), st.Dir)
        Dim slipNo As String = co("", "0")
        st.Sql("delete from ProdCsgn")
        ' The repost uses the slip and the line's Stktrans UID from "o", and must return the same
        ' slip.
        Assert.Equal(slipNo, co(slipNo, st.Value("select UID from Stktrans where ID='CO" & slipNo & "'", "o")))
        ' After the delete, the repost writes the missing MAIN row for P1 once.
        Assert.Equal("1", st.Value("select count(*) from ProdCsgn where Part='P1' and Area='MAIN'"))
    End Sub

    <Fact>
    Public Sub CustomerOrderRepostUpdatesItsOwnOrderCopyRow()
        Dim st As New SqlEditionStore()
        Dim co = Function(part As String, slip As String, uid As String) st.S("updatecustomerorderdx", QuasaNoStore.Dx(
            "UID~_CustCode~_BillTo~_DelName~_DelAd1~_DelAd2~_DelAd3~_PackSlip~_OrderNo~_DueDate~_Reference~_SalesMan~_Courier~_ConNote~_Cartons~_Weight~_Message~_Freight~_Area~_Status~_UserID~_Paid~_Tendered~_Change~_InvoicedBy~_PackedBy~_CheckedBy~_CashDiscRate~_CashDiscAmount~_CommRate~_CommAmount~_PayDays~_PayDate~_DeptCode~_GLCode",
            "0~_C1~_C1~_~_~_~_~_" & slip & "~_ORD1~_10/03/2026~_~_~_~_~_~_~_~_0~_~_Final~_admin~_0~_0~_0~_~_~_~_~_~_~_~_~_~_~_",
            "RecordCount~_Part~_RefPart~_Description~_Status~_Ord~_Supp~_RefPrice~_Disc~_Price~_Total~_UID",
            "1~_" & part & "~_~_Part " & part & "~_ORD~_2~_2~_20~_~_20~_40~_" & uid), st.Dir)
        ' The P1 order exists only so that a second order's repost can be checked against it.
        co("P1", "", "0")
        Dim slipNo As String = co("P2", "", "0")
        ' Reposting the P2 order by its slip and its line's UID returns the same slip.
        Assert.Equal(slipNo, co("P2", slipNo, st.Value("select UID from Stktrans where ID='CO" & slipNo & "'", "o")))
        ' the first order's copy row stays its own
        Assert.Equal("1", st.Value("select count(*) from COInv where Part='P1'"))
        ' Each part still has exactly one COInv row.
        Assert.Equal("1", st.Value("select count(*) from COInv where Part='P2'"))
    End Sub

    <Fact>
    Public Sub PrimarySupplierCustomerGetsTheRetailPrice6()
        Dim st As New SqlEditionStore()
        st.Sql("update Customer set PrimarySupplierPriceF=true where CustCode='C1'")
        st.Sql("update Product set Price6=15, PriceFRetail=true where Part='P1'")
        ' C1 is flagged for primary supplier pricing, and P1's Price6 of 15 has PriceFRetail set;
        ' field 44 shows 15.00.
        Assert.Equal("15.00", Cell(st.S("getspecificproductdx", "P1", "", st.Dir, "C1", "", "false", "1"), 1, 44))
    End Sub

    <Fact>
    Public Sub RebateLowersThePromotionBasePrice()
        Dim st As New SqlEditionStore()
        st.Sql("update Customer set Rebate=5 where CustCode='C1'")
        ' The promotion runs from 1 to 31 Mar 2026, so it covers the store's period date of 10
        ' Mar.
        st.Sql("update Product set Promo1=16, ProstDate=#01/Mar/2026#, ProFinDate=#31/Mar/2026# where Part='P1'")
        ' The sixth argument is "true" here, where the other product lookups pass "false".
        Dim dx As String = st.S("getspecificproductdx", "P1", "", st.Dir, "C1", "", "true", "1")
        ' A promotion of 16 less the 5% rebate: 16 × 0.95 = 15.20. Field 64 flags the promotion,
        ' and field 65 gives the unformatted 15.2.
        Assert.Equal({"15.20", "True", "15.2"}, {Cell(dx, 1, 44), Cell(dx, 1, 64), Cell(dx, 1, 65)})
    End Sub

    <Fact>
    Public Sub GoodsInLinesShowTheSuppliersPartCostAndFob()
        Dim st As New SqlEditionStore()
        st.Sql("update BusInfo set Activated999=false")
        Assert.Equal("GI1", st.S("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_SuppCode~_DueDate~_PbsDate~_InvNo~_SubTotal~_SalesTax~_Total~_PBSUser~_BatchID",
            "GI~_SUP1~_10/03/2026~_10/03/2026~_INV100~_50~_5~_55~_admin~_1",
            "Part~_Desc~_Supp~_Ord~_Nett~_PreTax~_SalesTax~_Price1~_UID",
            "P1~_Part P1~_5~_5~_10~_50~_5~_20~_0"), "GI", st.Dir))
        ' the supplier's row that the posting wrote, with its part code, cost and FOB
        st.Sql("update ProdAlt set SuppPart='SP1', SuppCost=8, SuppFob=5 where SuppProd='P1' and SuppCode='SUP1'")
        ' With the extra "true", the lines carry the supplier's details from ProdAlt.
        Dim gi As String = st.S("getstktransproductdx", "GI1", "", st.Dir, "true")
        ' Field 38 is the supplier's part, field 39 the FOB (5.00) and field 40 the cost (8.00).
        Assert.Equal({"SP1", "5.00", "8.00"}, {Cell(gi, 1, 38), Cell(gi, 1, 39), Cell(gi, 1, 40)})
    End Sub

    <Fact>
    Public Sub MinLevelAveragesNoMoreThanTheMonthsItSums()
        Dim st As New SqlEditionStore()
        st.Sql("update Product set PrefSupp='SUP1', ROManual=false, Sea=false where Part='P1'")
        ' The supplier averages over 36 months, but only one month of sales is stored: 280 in June
        ' 2025.
        st.Sql("update Supplier set Averaging=36 where SuppCode='SUP1'")
        st.Sql("insert into ProdGrph (Part, [Year], [Month], SalesQty) values ('P1', 2025, 6, 280)")
        ' Minimum and maximum levels of 4 and 8 weeks, from sales only, using the preferred
        ' supplier's settings; an empty answer means the job ran through.
        Assert.Equal("", st.S("generateminmaxlevelsdx", "PrefSupp~_SalesOnly~_UsePrefSuppSettings~_MinWeeks~_MaxWeeks~|SUP1~_True~_True~_4~_8", "", st.Dir))
        Assert.Equal("12", st.Value("select MinLvlQty from Product where Part='P1'"))
    End Sub

    <Fact>
    Public Sub StockedOrderCountWithNoOrderTypeChosenIsACount()
        Dim st As New SqlEditionStore()
        ' Stocked type, no area and all three order flags false.
        Assert.Equal("0", st.S("generateordersavailable", "GenerateType~_Area~_COBO~_COOnly~_BOOnly~|stocked~_~_false~_false~_false", st.Dir))
    End Sub

    <Fact>
    Public Sub DataSetAskedOfAServerIsReadFromTheServersFolder()
        WebHost.EnsureStarted()
        Dim st As New SqlEditionStore()
        ' ./database is the server's data folder (webhost.sh links it); the engine's application folder has none.
        Dim ds As DataSet = st.DS("select Name from Info", "./database", "pbs.mdb", WebHost.Address)
        ' A DataSetName starting with "!" carries the error, so it is also given as the failure
        ' message.
        Assert.False(ds.DataSetName.StartsWith("!"), ds.DataSetName)
        ' The Info table's single row is read.
        Assert.Equal(1, ds.Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub OptionsChangesReachEachInfoTable()
        Dim st As New SqlEditionStore()
        Assert.Equal("Success", st.S("updateinfofields", st.Dir, "Recordcount~_TableName~_FieldName~_FieldValue~|1~_info~_InvoiceNo~_41~|2~_businfo~_Prefix~_INV", ""))
        Assert.Equal({"41", "INV"}, {st.Value("select InvoiceNo from Info"), st.Value("select Prefix from BusInfo")})
    End Sub

    <Fact>
    Public Sub DatabaseCopiedFromAServerInBlocksIsTheSame()
        WebHost.EnsureStarted()
        Dim st As New SqlEditionStore()
        Dim db() As Byte = File.ReadAllBytes(Path.Combine(st.Dir, "pbs.mdb"))
        Dim copy As String = Path.Combine(st.Dir, "copy")
        ' Asks the server for bytes 0 to 8192 of pbs.mdb to be appended into the copy folder; the
        ' answer is the count written.
        Assert.Equal("8192", st.S("appendbinarydata", WebHost.Address, st.Dir, "pbs.mdb", copy, "pbs.mdb", "0", "8192", "false"))
        ' The copied file must equal the first 8192 bytes of the store's own database.
        Assert.Equal(db.Take(8192), File.ReadAllBytes(copy & "\pbs.mdb"))
    End Sub

    <Fact>
    Public Sub CopyWithFallbackTakesAFolderNamedWithAnUnderscore()
        Dim st As New SqlEditionStore()
        ' The folder's own underscore sits inside an argument whose paths are joined with "_".
        Dim d As String = Directory.CreateDirectory(st.Dir & "/Optimise_1").FullName
        File.WriteAllText(d & "/PBSNEW.MDB", "new")
        ' Arguments: the target, its replacement and the old-copy name. pbs.mdb is missing in that
        ' folder, and PBSNEW.MDB holds "new".
        Assert.Equal("Success", st.S("copyfileswithfallback", d & "/pbs.mdb_" & d & "/PBSNEW.MDB_" & d & "/PBSold.mdb"))
        ' The target now holds the replacement's content.
        Assert.Equal("new", File.ReadAllText(d & "/pbs.mdb"))
    End Sub

    <Fact>
    Public Sub ZipFromAServerExtractsTheSameDatabase()
        WebHost.EnsureStarted()
        Dim st As New SqlEditionStore()
        Dim copy As String = Path.Combine(st.Dir, "copy")
        ' The server zips pbs.mdb as pbs.zip and it is extracted into the copy folder; the answer
        ' starts with "Success:".
        Assert.StartsWith("Success:", st.S("zipcopyextract", WebHost.Address, st.Dir, "pbs.mdb", copy, "pbs.zip", "true"))
        ' The extracted file is byte for byte the store's pbs.mdb.
        Assert.Equal(File.ReadAllBytes(Path.Combine(st.Dir, "pbs.mdb")), File.ReadAllBytes(copy & "\pbs.mdb"))
    End Sub

End Class
