' Jobs of 011's getFunction other than posting, on a data folder made from the schema.
Public Class QuasaNoJobTests

    <Fact>
    Public Sub LicenceCheckRefusesUnlicensedData()
        Dim st As New QuasaNoStore()
        ' A fresh data folder has no licence, so the check returns this exact error instead of a
        ' result.
        Assert.Equal("!Incorrect licence number", st.F("checkv12licence", st.Dir, "pc1", "user1"))
    End Sub

    <Fact>
    Public Sub LicenceRenewalIsRefused()
        Dim st As New QuasaNoStore()
        ' A customer code is set first, yet the renewal still ends in a Not Updated error.
        st.Sql("update BusInfo set PBSCustCode='ACME1'")
        Assert.StartsWith("!Not Updated", st.F("updatev12licence", st.Dir, ""))
    End Sub

    <Fact>
    Public Sub RecordsAreUpdatedByUidAndAddedWithUidZero()
        Dim st As New QuasaNoStore()
        ' Header UID and Phone, one row with UID 1, so only the phone of the record with UID 1
        ' changes.
        Assert.Equal("Success", st.F("updatepbsdatadx", "UID~_Phone~|1~_0299", "Customer", st.Dir, "pbs.mdb"))
        ' UID 0 means a new record: C9 is added with its phone.
        Assert.Equal("Success", st.F("updatepbsdatadx", "UID~_CustCode~_Phone~|0~_C9~_0288", "Customer", st.Dir, "pbs.mdb"))
        ' getdx puts the row count before the column names, then one numbered row per record. C2
        ' has no phone, so its row ends in an empty field.
        Assert.Equal("3~_CustCode~_Phone~|1~_C1~_0299~|2~_C2~_~|3~_C9~_0288", st.F("getdx", "select CustCode, Phone from Customer order by CustCode", st.Dir, "p"))
        ' An unknown table comes back as an error string rather than an exception.
        Assert.StartsWith("!", st.F("updatesql", "update NoSuchTable set x=1", st.Dir, "p"))
    End Sub

    <Fact>
    Public Sub LockBlocksWritesUntilUnlocked()
        Dim st As New QuasaNoStore()
        ' Lock kind LOCKWRITE held by optimise:admin, with 600 as the last argument.
        Assert.Equal("Success", st.F("lockdatabase", st.Dir, "LOCKWRITE", "optimise:admin", "600"))
        ' While the lock holds, updatesql refuses and names the holder in its error.
        Assert.StartsWith("!Server Lock: optimise:admin", st.F("updatesql", "update Customer set Phone='1'", st.Dir, "p"))
        Assert.Equal("Success", st.F("unlockdatabase", st.Dir))
        ' After unlocking, a direct write goes through.
        st.Sql("update Customer set Phone='1'")
    End Sub

    <Fact>
    Public Sub OutOfDateDatabaseIsRefreshedFromTheTemplate()
        Dim st As New QuasaNoStore()
        ' LastDate is set back and an index dropped; checkpbs must then ask for a refresh, and
        ' refreshpbs must rebuild the index.
        st.Sql("update Info set LastDate=#01/Jan/2023#")
        st.Sql("drop index CustCode on Customer")
        Assert.Equal("RefreshDB Required", st.F("checkpbs", st.Dir, st.Dir))
        Assert.Equal("Success", st.F("refreshpbs", st.Dir, st.Dir))
        ' getindexnames joins a table's index names with commas; CustCode is back beside UID.
        Assert.Equal("CustCode,UID", st.F("getindexnames", st.Dir, "pbs.mdb", "Customer"))
        Assert.Equal("No RefreshDB Required", st.F("checkpbs", st.Dir, st.Dir))
    End Sub

    <Fact>
    Public Sub HistoryYearRefreshesThatYearsHistoryFile()
        Dim st As New QuasaNoStore()
        ' Copies pbo.mdb to a history file named for its year and drops that copy's Part index.
        IO.File.Copy(IO.Path.Combine(st.Dir, "pbo.mdb"), IO.Path.Combine(st.Dir, "pbst2025.mdb"))
        st.Sql("drop index Part on Stktrans", "pbst2025.mdb")
        ' The fourth argument gives the year, so refreshpbs works on that year's history file.
        Assert.Equal("Success", st.F("refreshpbs", st.Dir, st.Dir, "2025"))
        ' Splitting on commas makes Contains match a whole index name, not a substring.
        Assert.Contains("Part", st.F("getindexnames", st.Dir, "pbst2025.mdb", "Stktrans").Split(","c))
    End Sub

    <Fact>
    Public Sub OptimisedTableKeepsEachRowsUid()
        Dim st As New QuasaNoStore()
        ' Deleting C1 leaves a gap in UIDs, so C2 keeping UID 2 in the copy shows that UIDs are
        ' not renumbered.
        st.Sql("delete from Customer where CustCode='C1'")
        ' Runs before insertmultitabledata, which is given the Optimise folder, PBSold.mdb,
        ' PBSNEW.MDB and the table to copy.
        Assert.Equal("Success", st.F("initialisedatabases", st.Dir))
        Assert.Equal("Success", st.F("insertmultitabledata", st.Dir & "\Optimise", "PBSold.mdb", "PBSNEW.MDB", "Customer"))
        Assert.Equal("2", st.Value("select UID from Customer where CustCode='C2'", "Optimise\PBSNEW.MDB"))
    End Sub

    <Fact>
    Public Sub EncryptedDatabaseIsUnreadableUntilDecrypted()
        Dim st As New QuasaNoStore()
        ' Encryption leaves pbs.edb, the name passed to decryptdatabase; in between, a plain query
        ' on the data fails.
        Assert.Equal("Success", st.F("encryptdatabase", st.Dir, "pbs.mdb"))
        Assert.StartsWith("!", st.F("getdx", "select Name from Info", st.Dir, "p"))
        Assert.Equal("Success", st.F("decryptdatabase", st.Dir, "pbs.edb"))
        Assert.Equal("Acme Parts", st.Value("select Name from Info"))
    End Sub

    <Fact>
    Public Sub RefreshDateReadsTheServerDate()
        Dim st As New QuasaNoStore()
        ' The result is compared with a fixed dd/MM/yyyy string, so it depends on the date the
        ' server holds.
        Assert.Equal("10/03/2026", st.F("refreshpbsdate", st.Dir))
    End Sub

    <Fact>
    Public Sub FinancialYearDatesRunFromTheYearStartToTheYearEnd()
        Dim st As New QuasaNoStore()
        ' The same store is run with year-end month 6 and then 12; each run rewrites the four
        ' dates in PbsInfo.
        For Each m In {"6", "12"}
            st.Sql("update Info set YearEndMth=" & m)
            Assert.Equal("Success", st.F("setfinancialyearstartenddates", st.Dir))
            ' With month 6 the year runs from the first of month 7 to the end of month 6 of the
            ' next year; with 12 it is a calendar year. Last year's pair is one year earlier.
            Assert.Equal(If(m = "6", "01/07/2025 30/06/2026 01/07/2024 30/06/2025", "01/01/2026 31/12/2026 01/01/2025 31/12/2025"),
                String.Join(" ", {"YTDStart", "YTDEnd", "LYTDStart", "LYTDEnd"}.Select(Function(f) CDate(st.Value("select " & f & " from PbsInfo")).ToString("dd/MM/yyyy"))))
        Next
    End Sub

    <Fact>
    Public Sub FileIsCopiedButNotOverwritten()
        Dim st As New QuasaNoStore()
        ' Arguments are folder, source, target and 0; the copy's size must equal the source's.
        Assert.Equal("Success", st.F("copyfile", st.Dir, "pbz.mdb", "pbz2.mdb", "0"))
        Assert.Equal(New IO.FileInfo(IO.Path.Combine(st.Dir, "pbz.mdb")).Length.ToString(), st.F("getfilesize", st.Dir, "pbz2.mdb"))
        ' Copying onto an existing target does not overwrite it and answers with a message
        ' starting "Success File ".
        Assert.StartsWith("Success File ", st.F("copyfile", st.Dir, "pbs.mdb", "pbz2.mdb", "0"))
    End Sub

    <Fact>
    Public Sub CopyWithFallbackTakesAFolderNamedWithAnUnderscore()
        Dim st As New QuasaNoStore()
        ' The folder name contains an underscore, the same character that separates the paths in
        ' the argument below.
        Dim d As String = IO.Directory.CreateDirectory(st.Dir & "/Optimise_1").FullName
        IO.File.WriteAllText(d & "/PBSNEW.MDB", "new")
        ' Three paths joined by _: target, then PBSNEW.MDB, then PBSold.mdb, which does not exist.
        ' pbs.mdb must end up with PBSNEW.MDB's content.
        Assert.Equal("Success", st.F("copyfileswithfallback", d & "/pbs.mdb_" & d & "/PBSNEW.MDB_" & d & "/PBSold.mdb"))
        Assert.Equal("new", IO.File.ReadAllText(d & "/pbs.mdb"))
    End Sub

    <Fact>
    Public Sub NoOldVersionRunning()
        ' The job returns the text False, not a Boolean.
        Assert.Equal("False", New QuasaNoStore().F("detectv9process"))
    End Sub

    <Fact>
    Public Sub UserSignsInOnlyWithThePassword()
        Dim st As New QuasaNoStore()
        ' Passwords are rows in userlist keyed by username and field.
        st.Sql("insert into userlist (username, field, [value]) values ('acme_admin', 'password', 'pw1')")
        ' A sign-in succeeds when the result has no leading !; a wrong password gets the exact
        ' invalid message.
        Assert.False(st.F("verifyuser", st.Dir, "pbs.mdb", "acme_admin", "pw1").StartsWith("!"))
        Assert.Equal("!Invalid Username and password ...", st.F("verifyuser", st.Dir, "pbs.mdb", "acme_admin", "pw2"))
    End Sub

    <Fact>
    Public Sub AdminV12SignInTakesOnlyThePasswordOfTheUsersFile()
        Dim st As New QuasaNoStore()
        st.Sql("insert into userlist (username, field, [value]) values ('acme_admin', 'password', 'pw1')")
        Assert.Equal("!Invalid Username and password ...", st.F("verifyv12user", st.Dir, "pbs.mdb", "acme_admin", "pw2"))
        ' The refused sign-in leaves the stored password as it was.
        Assert.Equal("pw1", st.Value("select [value] from userlist where username='acme_admin'"))
        ' the users file in the program's folder holds the admin's password: the store takes it on at sign-in
        st.Sql("INSERT INTO Users (Username, [Password], DataPath, ExternalServerIP) VALUES ('ACME_ADMIN', 'pw3', 'data', '127.0.0.1')", "pbsusers.mdb")
        ' Finally deletes the users file from the base directory so later tests run without it.
        Dim users As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "pbsusers.mdb")
        IO.File.Copy(st.Dir & "/pbsusers.mdb", users, True)
        Try
            Assert.False(st.F("verifyv12user", st.Dir, "pbs.mdb", "acme_admin", "pw3").StartsWith("!"))
            ' After signing in with the users-file password, userlist holds that password too.
            Assert.Equal("pw3", st.Value("select [value] from userlist where username='acme_admin'"))
        Finally
            IO.File.Delete(users)
        End Try
    End Sub

    <Fact>
    Public Sub PriceSetByPercentOfCost()
        Dim st As New QuasaNoStore()
        ' Arguments are the folder, the product select, a rule (price column, percent, base
        ' column) and an options row. 150 percent of P1's CurrCost gives 15.
        Assert.Equal("Success", st.F("updatepercpricechangedx", st.Dir, "select * from Product where Part='P1'",
                                     "Price A~_150~_CurrCost~_0", "x~|0~_1~_0~_0~_0~_0~_0~_0~_0~_~_~_"))
        Assert.Equal("15", st.Value("select Price1 from Product where Part='P1'"))
        ' P2 is outside the select and keeps its 20.
        Assert.Equal("20", st.Value("select Price1 from Product where Part='P2'"))
    End Sub

    <Fact>
    Public Sub CustomerPricingWithTheFiveArgumentsTheInvoiceCopySends()
        Dim st As New QuasaNoStore()
        ' Five arguments: the row list of parts, the folder, customer C1 and two false flags.
        Dim r As String = st.F("getcustomerpricingdx", "2~_Part~|1~_P1~|2~_P2", st.Dir, "C1", "false", "false")
        ' The result keeps the row count and Part columns and adds CustomerPrice.
        Assert.StartsWith("2~_Part~_CustomerPrice~_", r)
        Assert.Contains("~|2~_P2~_20~_", r)
    End Sub

    <Fact>
    Public Sub CustomersOwnRuleIsKeptWhenAnotherCodesRuleFollows()
        Dim st As New QuasaNoStore()
        ' Reference part in group G1 with price A 20, price B 30 and cost 10.
        st.Sql("insert into RefPart (Part, [Group], PriceA, PriceB, Cost) values ('R100', 'G1', 20, 30, 10)", "pbsref.mdb")
        ' C1 takes its prices as C2 but has its own group rule B10, while C2's rule B20 follows
        ' for subgroup S1.
        st.Sql("update Customer set PriceAs='C2' where CustCode='C1'")
        st.Sql("insert into CustPrce (CustCode, [Group], Disc) values ('C1', 'G1', 'B10')")
        st.Sql("insert into CustPrce (CustCode, [Group], SubGroup, Disc) values ('C2', 'G1', 'S1', 'B20')")
        ' Ends in cost 10, price 27 and 0. 27 is price B 30 less 10 percent, so C1's own B10 is
        ' used rather than C2's B20, which would give 24.
        Assert.EndsWith("~_10~_27~_0", st.F("getcustomerrefpricingdx", "1~_RefUID~|1~_1", st.Dir, "C1"))
    End Sub

    <Fact>
    Public Sub CustomersReferencePriceKeepsTheBarcodeAndCatalogueCode()
        Dim st As New QuasaNoStore()
        st.Sql("insert into RefPart (Part, Brand, AAPI, BarCode, PriceA, Cost) values ('R100', 'BOS', 'AB-77', '0712345678901', 20, 10)", "pbsref.mdb")
        ' Barcode, catalogue code and brand come back next to each other, in that order.
        Assert.Contains("~_0712345678901~_AB-77~_BOS~_", st.F("getcustomerrefpricingdx", "1~_RefUID~|1~_1", st.Dir, "C1"))
    End Sub

    <Fact>
    Public Sub CustomersReferencePriceIsFoundByPartAndBrand()
        Dim st As New QuasaNoStore()
        st.Sql("insert into RefPart (Part, Brand, PriceA, Cost) values ('R100', 'BOS', 20, 10)", "pbsref.mdb")
        ' The part is found by its RefPart and Brand columns instead of a RefUID; the row ends in
        ' cost 10, price 20 and 0.
        Assert.EndsWith("~_10~_20~_0", st.F("getcustomerrefpricingdx", "1~_RefPart~_Brand~|1~_R100~_BOS", st.Dir, "C1"))
    End Sub

    <Fact>
    Public Sub ReferencePartIsFilledInWithoutACustomer()
        Dim st As New QuasaNoStore()
        st.Sql("insert into RefPart (Part, Brand, [Group], PriceA, Cost) values ('R100', 'BOS', 'G1', 20, 10)", "pbsref.mdb")
        ' With an empty customer code, the group and price fields are still filled.
        Dim r As String = st.F("getcustomerrefpricingdx", "1~_RefPart~_Brand~|1~_R100~_BOS", st.Dir, "")
        Assert.Contains("~_G1~_", r)
        Assert.EndsWith("~_20~_0~_0~_0~_0~_0~_10~_~_0", r)
    End Sub

    <Fact>
    Public Sub ReferencePartBecomesAProduct()
        Dim st As New QuasaNoStore()
        st.Sql("insert into RefPart (Part, [Desc]) values ('R100', 'Ref part')", "pbsref.mdb")
        ' 1 is a RefUID; the result maps refuid to the UID of the new product, whose part is R100.
        Assert.StartsWith("1~_refuid~_part~_partuid~_~|1~_1~_R100~_", st.F("addproductsfromreffile", "1", st.Dir))
        Assert.Equal("R100", st.Value("select Part from Product where Part='R100'"))
    End Sub

    <Fact>
    Public Sub ProductTakesCostAndPriceFromTheReference()
        Dim st As New QuasaNoStore()
        st.Sql("update Product set PrefSupp='SUP1' where Part='P1'")
        ' The reference row's MfgCode SUP1 matches P1's preferred supplier, which links the two.
        st.Sql("insert into RefPart (MfgCode, Part, Cost, PriceA) values ('SUP1', 'P1', 12, 30)", "pbsref.mdb")
        ' An empty result means success for this job; the flags row asks to update price A and
        ' current cost.
        Assert.Equal("", st.F("updateproductfromreferencedx", st.Dir, "100", "", "SUP1", "UpdatePriceA~_UpdateCurrCost~|1~_1"))
        Assert.Equal("12", st.Value("select CurrCost from Product where Part='P1'"))
        Assert.Equal("30", st.Value("select Price1 from Product where Part='P1'"))
    End Sub

    ' A server's data folder: its reference file gets WHStock as README says, then a reference part and its warehouse stock.
    Friend Shared Function ServerStore(Optional st As QuasaNoStore = Nothing) As QuasaNoStore
        ' Uses the given store, or makes a new one.
        If st Is Nothing Then st = New QuasaNoStore()
        ' Runs whstock.sql through sqlite3 against pbsref.mdb. WaitForExit keeps the inserts below
        ' from running before the WHStock table exists.
        Process.Start("sh", "-c 'sqlite3 " & st.Dir & "/pbsref.mdb < " & st.Root & "/011_QuasaNo/src/Database/whstock.sql'").WaitForExit()
        ' Pack size 6, cost 12 and price A 30 are the figures the order-line tests expect.
        st.Sql("insert into RefPart (Part, [Desc], BarCode, SKU, PriceA, Cost, PackSize, Status) values ('R100', 'Ref part', '9300000000017', 'S100', 30, 12, '6', 'A')", "pbsref.mdb")
        ' Stock per warehouse: 5, 0 and 12, 17 in total.
        st.Sql("insert into WHStock (SKU, BRI, MEL, PER, Total) values ('S100', 5, 0, 12, 17)", "pbsref.mdb")
        Return st
    End Function

    <Fact>
    Public Sub ReferencePriceSearchGivesTheWarehouseStock()
        Dim st As QuasaNoStore = ServerStore()
        ' Takes row 1 and splits it into fields.
        Dim row() As String = st.F("getproductpricerefdx", "Part='R100'", "PER", st.Dir, "10", "", "false", "1").Split({"~|"}, StringSplitOptions.None)(1).Split({"~_"}, StringSplitOptions.None)
        ' Fields 1, 2, 6, 10 and 11 are part, description, price, cost and the warehouse summary
        ' as code:qty pairs with the total.
        Assert.Equal({"R100", "Ref part", "30.00", "12", "BRI:5,MEL:0,PER:12,Total:17"}, {row(1), row(2), row(6), row(10), row(11)})
    End Sub

    <Fact>
    Public Sub OrderFileLineIsPricedFromTheReferenceInWholePacks()
        Dim st As QuasaNoStore = ServerStore()
        Dim line As String = "1~_R100~_~_~_~_7~_7" & String.Concat(Enumerable.Repeat("~_", 12))
        ' The 7 asked for becomes 12, two whole packs of 6, and the row ends with the pack size 6.
        Assert.Equal("Lne~_Part~|1~_R100~_9300000000017~_Ref part~_5~_12~_12~_30.00~_~_12.00~_~_BRI:5,MEL:0,PER:12,Total:17~_~_~_~_~_~_6~_",
                     st.F("getproductrefstatus", "Lne~_Part~|" & line, "BRI", "", st.Dir, "false"))
    End Sub

    <Fact>
    Public Sub PartNumbersAndCodesAreKeptUnique()
        Dim st As New QuasaNoStore()
        ' On success addpartnumber returns the new code; for an existing part it returns an error
        ' naming it.
        Assert.Equal("P9", st.F("addpartnumber", st.Dir, "P9", "0"))
        Assert.Equal("!Product:P1 already exists.", st.F("addpartnumber", st.Dir, "P1", "0"))
        ' With an empty old part the message has two spaces where the code would be.
        Assert.Equal("!Part:  not found...", st.F("changepartnumber", "", "P4", "0", st.Dir))
        ' C2 becomes C3, and the customer is found by name afterwards.
        Assert.Equal("Success", st.F("changecustcode", "C2", "C3", "0", st.Dir))
        Assert.Equal("C3", st.Value("select CustCode from Customer where [Name]='Bay Garage'"))
    End Sub

    <Fact>
    Public Sub PartIsNotMergedIntoItself()
        Dim st As New QuasaNoStore()
        ' 1 asks for a merge; merging a part into itself is refused and P1 stays a single row.
        Assert.StartsWith("!", st.F("changepartnumber", "P1", "P1", "1", st.Dir))
        Assert.Equal("1", st.Value("select count(*) from Product where Part='P1'"))
    End Sub

    <Fact>
    Public Sub MergedPartLeavesNoStatisticsBehind()
        Dim st As New QuasaNoStore()
        st.Sql("insert into ProdStat (Part) values ('P1')")
        st.Sql("insert into ProdStat (Part) values ('P2')")
        ' Both parts have a statistics row, and after merging P1 into P2 none is left under P1.
        Assert.Equal("Success", st.F("changepartnumber", "P1", "P2", "1", st.Dir))
        Assert.Equal("0", st.Value("select count(*) from ProdStat where Part='P1'"))
    End Sub

    <Fact>
    Public Sub SupplierOrderFillsUpToMaximum()
        Dim st As New QuasaNoStore()
        ' Stock 1 with maximum 10: filling up to the maximum needs 10 - 1 = 9.
        st.Sql("update Product set PrefSupp='SUP1', MinLvlQty=4, MaxLvlQty=10, InStkQty=1 where Part='P1'")
        ' Generate type 1 for supplier SUP1 with UpToMax on, and no area.
        Dim rows() As String = st.F("generateorderdx", "GenerateType~_SuppCode~_UpToMax~|1~_SUP1~_1", "", st.Dir).Split({"~|"}, StringSplitOptions.None)
        Dim head As List(Of String) = rows(0).Split({"~_"}, StringSplitOptions.None).ToList()
        Assert.Equal(2, rows.Length)
        ' The column is found by its lower-case name in the header row.
        Assert.Equal("9", rows(1).Split({"~_"}, StringSplitOptions.None)(head.IndexOf("orderqty")))
    End Sub

    <Fact>
    Public Sub NewPeriodMovesToTheNextMonth()
        Dim st As New QuasaNoStore()
        ' The period date moves to the first day of the month after the store's current period.
        Assert.Equal("Success", st.F("setnewperiod", st.Dir))
        Assert.Equal("01/04/2026", st.Value("select PbsDate from Info"))
    End Sub

    <Fact>
    Public Sub CustomerBalancesAgeTheUnpaidInvoices()
        Dim st As New QuasaNoStore()
        ' Invoice for C1 of 44, all unpaid, due one month before the store date that is set next.
        st.Sql("insert into Pbstrans (ID, CustCode, BillTo, DueDate, Total, Unpaid) values ('IE1', 'C1', 'C1', #10/Mar/2026#, 44, 44)", "o")
        st.Sql("update Info set PbsDate=#10/Apr/2026#")
        ' The last argument 100 is the batch size; an empty result ends the run.
        Assert.Equal("", st.F("generatecustomerbalances", st.Dir, "false", "", "", "100"))
        ' Aged one month, the 44 lands in ThirtyDays and Current is 0.
        Assert.Equal("1~_Current~_ThirtyDays~|1~_0~_44", st.F("getdx", "select [Current], ThirtyDays from Customer where CustCode='C1'", st.Dir, "p"))
    End Sub

    <Fact>
    Public Sub SupplierBalancesRunInBatchesOfTheDefaultSize()
        Dim st As New QuasaNoStore()
        ' With batch size 0 the first call stops after SUP1 and returns it. Passing SUP1 as the
        ' start of the second call finishes with an empty result.
        Assert.Equal("SUP1", st.F("generatesupplierbalances", st.Dir, "false", "", "", "0"))
        Assert.Equal("", st.F("generatesupplierbalances", st.Dir, "false", "SUP1", "", "0"))
    End Sub

    <Fact>
    Public Sub ProductStatisticsEndAfterTheLastPart()
        Dim st As New QuasaNoStore()
        ' Starting at P3 with batch size 1 gives an empty result instead of a next part.
        Assert.Equal("", st.F("generateproductstatistics", st.Dir, "false", "P3", "", "1"))
    End Sub

    <Fact>
    Public Sub RebuiltGraphsGiveTheFirstPartItsSales()
        Dim st As New QuasaNoStore()
        ' A sale of 3 of P1 in the store's current month, not suspended.
        st.Sql("insert into Stktrans (ID, Part, TrnType, Supp, PreTaxPrice, DueDate, Suspended) values ('IE1', 'P1', 'IE', 3, 20, #05/Mar/2026#, false)", "o")
        ' The last argument true switches on the graph rebuild the expected figure comes from.
        Assert.Equal("", st.F("generateproductstatistics", st.Dir, "false", "", "", "100", "", "false", "true"))
        Assert.Equal("3", st.Value("select SalQtyMTD from Product where Part='P1'"))
    End Sub

    <Fact>
    Public Sub CustomerGroupTotalsStayTheSameOnASecondFullRun()
        Dim st As New QuasaNoStore()
        st.Sql("insert into Stktrans (ID, Part, Reference, Supp, PreTaxPrice, DueDate) values ('IE1', 'P1', 'C1', 3, 20, #05/Mar/2026#)", "o")
        ' 3 at 20 this year and 1 at 20 the year before give totals of 60 and 20; two full runs
        ' must not double them.
        st.Sql("insert into Stktrans (ID, Part, Reference, Supp, PreTaxPrice, DueDate) values ('IE2', 'P1', 'C1', 1, 20, #05/Mar/2025#)", "o")
        For i As Integer = 1 To 2
            ' Batch size 0 with end part P3 covers every part in one call.
            Assert.False(st.F("generateproductstatistics", st.Dir, "false", "", "P3", "0").StartsWith("!"))
        Next
        Assert.Equal("60", st.Value("select SalesVal from CustGrp where CustCode='C1' and [Year]=2026"))
        Assert.Equal("20", st.Value("select SalesVal from CustGrp where CustCode='C1' and [Year]=2025"))
    End Sub

    <Fact>
    Public Sub SalesHistoryBucketsEndAfterTheLastPart()
        Dim st As New QuasaNoStore()
        ' The same end-of-run check for the 24-month sales buckets.
        Assert.Equal("", st.F("generateprodstat24", st.Dir, "false", "P3", "", "0"))
    End Sub

    <Fact>
    Public Sub OrderFiguresEndAfterTheLastPart()
        Dim st As New QuasaNoStore()
        ' The same end-of-run check for the order figures.
        Assert.Equal("", st.F("generateproductorders", st.Dir, "false", "P3", "", "0"))
    End Sub

    <Fact>
    Public Sub SupplierStatisticsRebuildTheGraphsWithTheDefaultBatchSize()
        Dim st As New QuasaNoStore()
        st.Sql("insert into Pbstrans (ID, SuppCode, TrnType, DueDate, SubTotal) values ('GI1', 'SUP1', 'GI', #05/Mar/2026#, 50)", "o")
        ' A GI transaction of 50 for SUP1 in the current month must show up as its month's
        ' purchases.
        Assert.Equal("", st.F("generatesupplierstatistics", st.Dir, "false", "", "", "0", "", "true"))
        Assert.Equal("50", st.Value("select PurValMtd from Supplier where SuppCode='SUP1'"))
    End Sub

    <Fact>
    Public Sub AreaStatisticsEndAfterTheLastPart()
        Dim st As New QuasaNoStore()
        ' The same end-of-run check for area statistics.
        Assert.Equal("", st.F("generateproductareastatistics", st.Dir, "false", "P3", "", "0"))
    End Sub

    <Fact>
    Public Sub AreaOrdersEndOnTheLastPartWithNoBatchSize()
        Dim st As New QuasaNoStore()
        ' Starts at P2 with batch size 0.
        Assert.Equal("", st.F("generateproductareaorders", st.Dir, "false", "P2", "", "0"))
    End Sub

    <Fact>
    Public Sub SupplierOrderWithoutDueDateCountsAsOnOrder()
        Dim st As New QuasaNoStore()
        st.Sql("insert into ProdCsgn (Part, Area) values ('P1', 'MAIN')")
        st.Sql("insert into Stktrans (ID, Part, FromArea, TrnType, Ord) values ('SO1', 'P1', 'MAIN', 'SO', 5)", "o")
        Assert.Equal("", st.F("generateproductareaorders", st.Dir, "false", "", "", "10"))
        ' A supplier order of 5 in area MAIN with no due date is counted in SuppOrdQty.
        Assert.Equal("5", st.Value("select SuppOrdQty from ProdCsgn where Part='P1'"))
    End Sub

    <Fact>
    Public Sub CustomerStatisticsWithGraphsRunWithNoBatchSize()
        Dim st As New QuasaNoStore()
        ' Batch size 0 with graphs on still finishes with an empty result.
        Assert.Equal("", st.F("generatecustomerstatistics", st.Dir, "false", "", "", "0", "", "false", "true"))
    End Sub

    <Fact>
    Public Sub MonthSummaryCountsAStocktakeWithoutPostings()
        Dim st As New QuasaNoStore()
        ' A stocktake of 2 at price 5 this month gives a month value of 2 x 5 = 10.
        st.Sql("insert into Stktrans (ID, Part, TrnType, DueDate, Supp, Price) values ('ST1', 'P1', 'ST', #02/Mar/2026#, 2, 5)", "o")
        Assert.Equal("Success", st.F("generateeomsummary", st.Dir))
        Assert.Equal("10", st.Value("select stocktakemtd from Summary"))
    End Sub

    <Fact>
    Public Sub BinLocationTakesTheStockItLacks()
        Dim st As New QuasaNoStore()
        ' Turns on the global option that allocates stock to bin locations.
        st.Sql("insert into userlist (username, field, [value]) values ('v12Global', 'option_AllocateBinLocations', 'true')")
        st.Sql("update Product set Location='B1', InStkQty=8 where Part='P1'")
        st.Sql("insert into ProdLcn (Part, Area, CsgnArea, Location, InStkQty) values ('P1', '', '', 'B1', 3)")
        Assert.Equal("", st.F("generateproductstatistics", st.Dir, "false", "", "", "10"))
        ' The product holds 8 at B1 but its bin row only 3, so the run raises the bin row to 8.
        Assert.Equal("8", st.Value("select InStkQty from ProdLcn where Part='P1'"))
    End Sub

    <Fact>
    Public Sub LedgerOpeningBalancesFillTheYear()
        Dim st As New QuasaNoStore()
        st.Sql("update GLInfo set YearStartDate=#01/Jul/2025#, GLDate=#10/Mar/2026#")
        st.Sql("insert into GLedger (GLCode, [Name], OBalYtd) values ('100', 'Bank', 50)")
        Assert.Equal("Success", st.F("createglob", st.Dir, ""))
        ' The opening balance fills 24 graph rows for account 100.
        Assert.Equal("24", st.Value("select count(*) from GLGrph where GLCode='100'"))
        ' The balance up to the ledger date equals the opening balance of 50.
        Assert.Equal("50", st.F("calcglbalance", st.Dir, "100", "10/03/2026", "0"))
    End Sub

    <Fact>
    Public Sub LedgerBalanceIsRecalculatedInTheMonthsAfterTheYearEnd()
        Dim st As New QuasaNoStore()
        ' The ledger date lies two months after the year end, in period 8 of a year that is not
        ' locked.
        st.Sql("update GLInfo set Yearenddate=#30/Jun/2025#, YearStartDate=#01/Jul/2024#, GLDate=#10/Aug/2025#, DateLocked=#30/Jun/2024#, PeriodNo=8, YearNo=2025")
        st.Sql("insert into GLedger (GLCode, [Name], Type) values ('100', 'Bank', 'Current Assets')")
        st.Sql("insert into GLGrph (GLCode, [Year], [Month], Nett) values ('100', 2025, 5, 30)")
        st.Sql("insert into GLGrph (GLCode, [Year], [Month], Nett) values ('100', 2025, 7, 20)")
        Assert.Equal("Success", st.F("updateglbalance", st.Dir, "100"))
        ' AY(11) holds 30, the month-5 nett alone; the month-7 movement of 20 after the year end
        ' is not added to it.
        Assert.Equal("30", st.Value("select [AY(11)] from GLedger where GLCode='100'"))
    End Sub

    <Fact>
    Public Sub SpreadsheetSavedAndReadBack()
        Dim st As New QuasaNoStore(), xl As String = IO.Path.Combine(st.Dir, "x.xlsx")
        ' The sheet data uses the same ~_ and ~| delimiters, and reading the sheet back gives the
        ' identical string.
        Assert.Equal("Success", st.F("saveexcelfiledx", xl, "Part~_Qty~|P1~_2", "Sheet1"))
        Assert.Equal("Part~_Qty~|P1~_2", st.F("readexcelfiledx", xl, "Sheet1"))
    End Sub

    <Fact>
    Public Sub FormulaIsCompiledToCheckIt()
        Dim st As New QuasaNoStore()
        ' Puts stubs/Vbnc first on PATH for the rest of the process, so the formula check compiles
        ' with what it finds there.
        Environment.SetEnvironmentVariable("PATH", IO.Path.Combine(st.Root, "stubs/Vbnc") & ":" & Environment.GetEnvironmentVariable("PATH"))
        Assert.Equal("Success", st.F("checkformuladx", "if {Product.Price1} > 10 then {Product.Price1} else 3", st.Dir))
        ' A broken expression gives an error with a double ! and the compiler's message.
        Assert.Equal("!!Error in formula: Syntax Error.", st.F("checkformuladx", "{Product.Price1} *+", st.Dir))
    End Sub

    <Fact>
    Public Sub InvoiceReportIsMailedAsPdf()
        Dim st As New QuasaNoStore(), mail As String = IO.Path.Combine(st.Dir, "mail")
        ' The code reads reports from BaseDirectory & "PeachReports/" (the web host's BaseDirectory ends with "/").
        Dim rdl As String = AppDomain.CurrentDomain.BaseDirectory & "PeachReports/Q" & IO.Path.GetFileName(st.Dir) & ".rdl"
        ' The report is named Q plus the store folder's name, in PeachReports under the base
        ' directory.
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(rdl))
        ' The smallest report the code reads: one dataset taking ID and Total from pbo.Pbstrans.
        IO.File.WriteAllText(rdl, "<Report><DataSets><DataSet Name=""pbstrans""><Query><CommandText>select ID, Total from pbo.Pbstrans</CommandText></Query>" &
                             "<Fields><Field Name=""ID""><DataField>ID</DataField></Field></Fields></DataSet></DataSets></Report>")
        ' The list shows each file name between ~_ separators.
        Assert.Contains("~_" & IO.Path.GetFileName(rdl) & "~_", st.F("getrdlfilelist", IO.Path.GetDirectoryName(rdl)))
        ' Sender address and name are set the other way round from the later mail test; here the
        ' subject shows the EmailFrom text.
        st.Sql("update Info set EmailHost='127.0.0.1', EmailFrom='Acme Parts@', EmailName='shop@acme.example'")
        st.Sql("insert into Pbstrans (ID, TrnType, Total) values ('IE7', 'IE', 44)", "o")
        ' The SMTP stand-in listens where the code's SmtpClient sends: port 25 unless mailSettings say otherwise.
        Dim port As Integer = New Net.Mail.SmtpClient().Port
        ' Starts the SMTP sink under mono, giving it the port and the folder it writes .eml files
        ' into.
        Dim sink As Process = Process.Start("mono", IO.Path.Combine(st.Root, "stubs/SmtpSink/bin/Debug/SmtpSink.exe") & " " & port & " " & mail)
        Try
            ' A fixed 1.5-second wait for the sink to listen; there is no readiness probe.
            Threading.Thread.Sleep(1500)
            ' Arguments: transaction ID, report name without .rdl, folder, recipient, an empty
            ' field and the body text.
            Assert.Equal("Success", st.F("emaildx", "IE7", IO.Path.GetFileNameWithoutExtension(rdl), st.Dir, "jo@example.com", "", "Thanks"))
            ' Single fails unless exactly one message was written.
            Dim sent As String = IO.File.ReadAllText(IO.Directory.GetFiles(mail, "*.eml").Single())
            Assert.Contains("Subject: Transaction IE7 attached from Acme Parts@", sent)
            Assert.Contains("IE7.pdf", sent)
        Finally
            ' Runs even when an assert fails: kills the sink and removes the whole report folder.
            sink.Kill()
            IO.Directory.Delete(IO.Path.GetDirectoryName(rdl), True)
        End Try
    End Sub

    <Fact>
    Public Sub RebalanceClearsForwardStockWithNoLaterTransactions()
        Dim st As New QuasaNoStore()
        st.Sql("update Product set FwdIEQty=5, FwdIEVal=50 where Part='P1'")
        Assert.Equal("Success", st.F("rebalanceproducts", "10/03/2026", st.Dir))
        ' Forward stock of 5 worth 50, with no later transactions, is cleared to 0.
        Assert.Equal("0", st.Value("select FwdIEQty from Product where Part='P1'"))
    End Sub

    <Fact>
    Public Sub ReconciliationCountsAStocktakeOnItsOwn()
        Dim st As New QuasaNoStore()
        st.Sql("insert into Stktrans (ID, Part, TrnType, Supp, Nett, DueDate) values ('ST1', 'P1', 'ST', 4, 40, #05/Mar/2026#)", "o")
        Assert.Equal("Success", st.F("calcproductreconciliation", "10/03/2026", st.Dir))
        ' A stocktake of 4 is counted into STQty on its own, with no other postings.
        Assert.Equal("4", st.Value("select STQty from Product where Part='P1'"))
    End Sub

    <Fact>
    Public Sub BackOrderRowWithNoStockLineMakesNoCustomerOrder()
        Dim st As New QuasaNoStore()
        ' The Parts column holds 99 and no stock line exists, so no transaction row is made.
        Assert.Equal("", st.F("generatecofrombo", "CustCode~_PackSlip~_OrderNo~_Parts~|C1~_~_~_99", st.Dir, "", "", "", "false"))
        Assert.Equal("0", st.Value("select count(*) from Pbstrans", "o"))
    End Sub

    <Fact>
    Public Sub FuturePricesApplyOnTheirStartDay()
        Dim st As New QuasaNoStore()
        st.Sql("update Product set FutStartDT=#05/Mar/2026#, Future1=25 where Part='P1'")
        ' A future price of 25 that starts on the date passed becomes Price1; the job's result is
        ' not checked.
        st.F("applyfutureprices", st.Dir, "500", "", "", "", "", "05/03/2026", "true", "false", "false", "false", "false", "false", "false")
        Assert.Equal("25", st.Value("select Price1 from Product where Part='P1'"))
    End Sub

    <Fact>
    Public Sub ProductSearchDefaultsToTenRowsWithPricesInCents()
        Dim st As New QuasaNoStore()
        st.Sql("update Product set Price1=20.5 where Part='P1'")
        ' Batch size 0; four rows are the leading row and three products.
        Dim rows() As String = st.F("getproductsearchdx", "Part like 'P*'", "", "", st.Dir, "0").Split({"~|"}, StringSplitOptions.None)
        Assert.Equal(4, rows.Length)
        ' Field 11 is Price1 with two decimals: 20.5 comes out as 20.50.
        Assert.Equal("20.50", rows(1).Split({"~_"}, StringSplitOptions.None)(11))
    End Sub

    <Fact>
    Public Sub PriceSearchWithCustomerPartsOnTakesAFilterWithoutQuotes()
        Dim st As New QuasaNoStore()
        st.Sql("update PBSInfo set CustomerPart=true")
        ' The same bare filter for both filter arguments, customer C1, with customer part numbers
        ' switched on.
        Dim rows() As String = st.F("getproductpricealtdx", "Price1 > 10", "Price1 > 10", "", st.Dir, "10", "C1", "false", "1").Split({"~|"}, StringSplitOptions.None)
        Assert.Equal(4, rows.Length)
    End Sub

    <Fact>
    Public Sub ProductWithAnApostropheInItsPartCodeIsLookedUp()
        Dim st As New QuasaNoStore()
        st.Sql("insert into Product (Part, Descr, Price1, CurrCost) values ('O''RING', 'O ring', 20, 10)")
        ' The SQL above doubles the apostrophe, while the job is given the plain code.
        Dim rows() As String = st.F("getspecificproductdx", "O'RING", "", st.Dir, "", "", "false", "1").Split({"~|"}, StringSplitOptions.None)
        Assert.Equal("O'RING", rows(1).Split({"~_"}, StringSplitOptions.None)(1))
    End Sub

    <Fact>
    Public Sub MarkupRepriceKeepsThePricesOfAProductWithoutCost()
        Dim st As New QuasaNoStore()
        st.Sql("insert into Markup (Code, Pc1, Pc2) values ('5', 50, 40)")
        st.Sql("update Product set Markup=5, CurrCost=0, Price2=18 where Part='P1'")
        Assert.Equal("Success", st.F("repriceproducts", st.Dir, "", "", "5"))
        ' Markup 5 on a product with zero cost: Price2 keeps its 18 instead of being recomputed
        ' from cost.
        Assert.Equal("18", st.Value("select Price2 from Product where Part='P1'"))
    End Sub

    <Fact>
    Public Sub LastCostRulePricesAtCostPlusItsMarkup()
        Dim st As New QuasaNoStore()
        st.Sql("update Product set LastCost=10 where Part='P1'")
        st.Sql("insert into CustPrce (CustCode, Part, Disc) values ('C1', 'P1', 'L10')")
        Dim row() As String = st.F("getproductpricealtdx", "Part='P1'", "Part='P1'", "", st.Dir, "10", "C1", "false", "1").Split({"~|"}, StringSplitOptions.None)(1).Split({"~_"}, StringSplitOptions.None)
        ' Rule L10 on a last cost of 10 gives 11.00, the cost plus 10 percent.
        Assert.Equal("11.00", row(8))
    End Sub

    <Fact>
    Public Sub ProductDataGivesTheStockOfTheAreaAskedFor()
        Dim st As New QuasaNoStore()
        st.Sql("insert into ProdCsgn (Part, Area, InStkQty) values ('P1', 'MAIN', 4)")
        st.Sql("insert into ProdCsgn (Part, Area, InStkQty) values ('P1', 'VAN', 2)")
        ' The result's parts are split on ~~; the third part holds the area stock, and only MAIN,
        ' the area asked for, must appear.
        Dim csgn As String = st.F("getproductdatadx", "part, descr, specfile", "P1", "0", "1", st.Dir, "p", "MAIN", "false", "true", "false", "", "").Split({"~~"}, StringSplitOptions.None)(2)
        Assert.Contains("~_MAIN~_", csgn)
        Assert.DoesNotContain("~_VAN~_", csgn)
    End Sub

    <Fact>
    Public Sub KeyValueClearedByAnEmptyValueAddsNoSecondRow()
        Dim st As New QuasaNoStore()
        Assert.Equal("Success", st.F("updatekeyvalues", st.Dir, "pbs.mdb", "UserList", "username", "global", "option_Test", "5"))
        Assert.Equal("Success", st.F("updatekeyvalues", st.Dir, "pbs.mdb", "UserList", "username", "global", "option_Test", ""))
        ' Setting 5 and then clearing with an empty value leaves one row for the key.
        Assert.Equal("1", st.Value("select count(*) from UserList where field='option_Test'"))
    End Sub

    <Fact>
    Public Sub TableRowWithNegativeUidIsDeleted()
        Dim st As New QuasaNoStore()
        ' UID -1 deletes the row matched through the key column CustCode.
        Assert.Equal("Success", st.F("updatetablesdx", "UID~_CustCode~|-1~_C2", "Customer", "CustCode", st.Dir, "pbs.mdb"))
        Assert.Equal("0", st.Value("select count(*) from Customer where CustCode='C2'"))
    End Sub

    <Fact>
    Public Sub ProductStatusFindsTheAlternateOfALongNumericCode()
        Dim st As New QuasaNoStore()
        st.Sql("insert into ProdAlt (SuppPart, SuppProd) values ('1234567890', 'P2')")
        Dim row() As String = st.F("getproductstatus", "Lne~_Part~|1~_1234567890" & String.Concat(Enumerable.Repeat("~_", 19)), "", "C1", st.Dir, "false").Split({"~|"}, StringSplitOptions.None)(1).Split({"~_"}, StringSplitOptions.None)
        ' A ten-digit supplier part maps to P2; the status row shows P2, the code entered and its
        ' description. Part and description are trimmed because they come back padded.
        Assert.Equal({"P2", "1234567890", "Part P2"}, {row(1).Trim(), row(2), row(3).Trim()})
    End Sub

    <Fact>
    Public Sub OrderFileLineOfSeventeenColumnsIsPriced()
        Dim st As QuasaNoStore = ServerStore()
        Dim line As String = "1~_R100~_~_~_~_7~_7" & String.Concat(Enumerable.Repeat("~_", 10))
        ' Seventeen fields (7, then ten empty): the result matches the nineteen-field case minus
        ' its last two fields, so the pack size 6 does not appear.
        Assert.Equal("Lne~_Part~|1~_R100~_9300000000017~_Ref part~_5~_12~_12~_30.00~_~_12.00~_~_BRI:5,MEL:0,PER:12,Total:17~_~_~_~_~_",
                     st.F("getproductrefstatus", "Lne~_Part~|" & line, "BRI", "", st.Dir, "false"))
    End Sub

    <Fact>
    Public Sub AreaOrderListZeroesTheSalesOfAPartWithoutAnAreaRow()
        Dim st As New QuasaNoStore()
        st.Sql("update Product set PrefSupp='SUP1' where Part in ('P1', 'P2')")
        st.Sql("insert into ProdCsgn (Part, Area, SalQtyMtd) values ('P1', 'MAIN', 7)")
        Dim rows() As String = st.F("generateorderdx", "GenerateType~_SuppCode~|5~_SUP1", "MAIN", st.Dir).Split({"~|"}, StringSplitOptions.None)
        Dim head As List(Of String) = rows(0).Split({"~_"}, StringSplitOptions.None).ToList()
        Assert.Equal("P2", rows(2).Split({"~_"}, StringSplitOptions.None)(1))
        ' Both parts are on SUP1, but only P1 has a MAIN row, with sales of 7; P2, with no area
        ' row, shows 0 sales.
        Assert.Equal("0", rows(2).Split({"~_"}, StringSplitOptions.None)(head.IndexOf("salqtymtd")))
    End Sub

    <Fact>
    Public Sub FillOrderFromDateIsReadDayFirst()
        Dim st As New QuasaNoStore()
        st.Sql("update Product set PrefSupp='SUP1' where Part='P1'")
        st.Sql("insert into Stktrans (ID, Part, TrnType, Ord, DueDate) values ('CO1', 'P1', 'CO', 2, #10/Mar/2026#)", "o")
        ' FromDate is given day first, and the customer order falls later in that month, so a
        ' single data row is found.
        Dim rows() As String = st.F("generateorderdx", "GenerateType~_SuppCode~_FillCO~_FromDate~|4~_SUP1~_1~_05/03/2026", "", st.Dir).Split({"~|"}, StringSplitOptions.None)
        Assert.Equal(2, rows.Length)
    End Sub

    <Fact>
    Public Sub ProductCategoriesMoveOnOnePartAtATime()
        Dim st As New QuasaNoStore()
        ' Category shares 40/30/20/10 with batch size 1: P1 is handled and P2 comes back as the
        ' next part.
        Assert.Equal("P2", st.F("generateproductcategoriesdx", "CatA~_CatB~_CatC~_CatD~|40~_30~_20~_10", "", st.Dir, "1"))
        Assert.Equal("E", st.Value("select Category from Product where Part='P1'"))
    End Sub

    <Fact>
    Public Sub RenamedCustomerStaysThePriceSourceOfOthers()
        Dim st As New QuasaNoStore()
        st.Sql("update Customer set PriceAS='C1' where CustCode='C2'")
        Assert.Equal("Success", st.F("changecustcode", "C1", "C5", "0", st.Dir))
        ' C2 takes its prices from C1, and renaming C1 to C5 updates that reference.
        Assert.Equal("C5", st.Value("select PriceAS from Customer where CustCode='C2'"))
    End Sub

    <Fact>
    Public Sub GroupGetsAPreferredSupplierWhereNoneWasSet()
        Dim st As New QuasaNoStore()
        st.Sql("update Product set GrpCode='BRK' where Part='P1'")
        ' With no old supplier and group BRK, P1, which has no preferred supplier, gets SUP1.
        Assert.Equal("Success", st.F("changesuppcode", st.Dir, "", "SUP1", "true", "false", "BRK", ""))
        Assert.Equal("SUP1", st.Value("select PrefSupp from Product where Part='P1'"))
    End Sub

    <Fact>
    Public Sub RenamedSupplierStaysTheSecondPreferredSupplier()
        Dim st As New QuasaNoStore()
        st.Sql("update Product set PrefSupp2='SUP1' where Part='P1'")
        Assert.Equal("Success", st.F("changesuppcode", st.Dir, "SUP1", "SUP9", "false", "false", "", ""))
        ' Renaming SUP1 to SUP9 also rewrites PrefSupp2.
        Assert.Equal("SUP9", st.Value("select PrefSupp2 from Product where Part='P1'"))
    End Sub

    <Fact>
    Public Sub CustomerIsNotMergedIntoAMissingCode()
        Dim st As New QuasaNoStore()
        st.Sql("insert into CustGrph (CustCode, [Year], [Month], SalesVal) values ('C1', 2026, 3, 40)")
        Assert.Equal("!CustCode: C9 not found...", st.F("changecustcode", "C1", "C9", "1", st.Dir))
        ' Merging into C9, which does not exist, is refused and C1's graph rows stay under C1.
        Assert.Equal("0", st.Value("select count(*) from CustGrph where CustCode='C9'"))
    End Sub

    <Fact>
    Public Sub UpdateSentToTheServerKeepsAPercentSign()
        WebHost.EnsureStarted()
        Dim st As New QuasaNoStore()
        ' The fifth argument routes the update through the web host; the % must arrive there
        ' unchanged.
        Assert.Equal("Success", st.F("updatesql", "update Product set Descr='Filter 10%CASH' where Part='P1'", st.Dir, "p", WebHost.Address))
        Assert.Equal("Filter 10%CASH", st.Value("select Descr from Product where Part='P1'"))
    End Sub

    <Fact>
    Public Sub PercentPriceChangeRoundsUpToFiveCents()
        Dim st As New QuasaNoStore()
        Assert.Equal("Success", st.F("updatepercpricechangedx", st.Dir, "select * from Product where Part='P1'",
                                     "Price A~_133.3~_CurrCost~_0", "x~|0~_1~_0~_0~_0~_0~_0~_0~_0.05~_~_~_"))
        ' 133.3 percent of P1's cost of 10 is 13.33, which rounds up to the next 0.05 step, set in
        ' the options row, giving 13.35.
        Assert.Equal("13.35", st.Value("select Price1 from Product where Part='P1'"))
    End Sub

    <Fact>
    Public Sub UserWithoutAnUnderscoreSignsIn()
        Dim st As New QuasaNoStore()
        st.Sql("insert into userlist (username, field, [value]) values ('jo', 'password', 'pw1')")
        ' A user name with no underscore signs in as well.
        Assert.False(st.F("verifyuser", st.Dir, "pbs.mdb", "jo", "pw1").StartsWith("!"))
    End Sub

    <Fact>
    Public Sub LockHolderWithALowerCaseNameTakesItsLockAgain()
        Dim st As New QuasaNoStore()
        Assert.Equal("Success", st.F("lockdatabase", st.Dir, "LOCKWRITE", "optimise:admin", "600"))
        ' The same holder taking the lock a second time succeeds.
        Assert.Equal("Success", st.F("lockdatabase", st.Dir, "LOCKWRITE", "optimise:admin", "600"))
    End Sub

    <Fact>
    Public Sub SupplierPageCountsTheContactsOfItsSuppliers()
        Dim st As New QuasaNoStore()
        st.Sql("insert into Supplier (SuppCode, [Name]) values ('SUP2', 'Parts Direct')")
        st.Sql("insert into Contacts (SuppCode) values ('SUP1')")
        st.Sql("insert into Contacts (SuppCode) values ('SUP2')")
        Dim parts() As String = st.F("getsupplierdatadx", "suppcode, specfile", "", "1", "10", st.Dir, "p", "", "").Split({"~~"}, StringSplitOptions.None)
        ' Two suppliers with one contact each; the fifth part ends with the count 2.
        Assert.EndsWith("~_2", parts(4))
    End Sub

    <Fact>
    Public Sub CustomerWithAnApostropheInItsCodeIsPriced()
        Dim st As New QuasaNoStore()
        st.Sql("insert into Customer (CustCode, [Name]) values ('O''NEIL', 'Pat O''Neil')")
        ' The code is passed without doubling the apostrophe; the row holds quantity 1, reference
        ' price 20, price 20 and empty discount and levels.
        Assert.Equal("1~_part~_orderqty~_refprice~_price~_disc~_qtypricelevels~_customerpricelevel~|1~_P1~_1~_20~_20~_~_~_", st.F("getspecificproductpricedx", "P1", "", st.Dir, "O'NEIL", "", "false", "1"))
    End Sub

    <Fact>
    Public Sub UpdateEndingWithARowDelimiterSucceeds()
        Dim st As New QuasaNoStore()
        ' The trailing ~| leaves an empty last row, which must not fail the update.
        Assert.Equal("Success", st.F("updatepbsdatacdx", "UID~_Name~|1~_Jo Smyth~|", "Customer", st.Dir, "pbs.mdb"))
        Assert.Equal("Jo Smyth", st.Value("select Name from Customer where CustCode='C1'"))
    End Sub

    <Fact>
    Public Sub CustomerPriceSearchDefaultsToTenRows()
        Dim st As New QuasaNoStore()
        ' Batch size 0 again; four rows are the leading row and three products.
        Dim rows() As String = st.F("getcatproductpricedx", "P", "", "", "", "", "", st.Dir, "0", "C1", "false", "1").Split({"~|"}, StringSplitOptions.None)
        Assert.Equal(4, rows.Length)
    End Sub

    <Fact>
    Public Sub MailGoesFromAnAddressWithAPlainSenderName()
        Dim st As New QuasaNoStore(), mail As String = IO.Path.Combine(st.Dir, "mail")
        ' With a plain sender name, the subject uses EmailName.
        st.Sql("update Info set EmailHost='127.0.0.1', EmailFrom='shop@acme.example', EmailName='Acme Parts'")
        Dim sink As Process = Process.Start("mono", IO.Path.Combine(st.Root, "stubs/SmtpSink/bin/Debug/SmtpSink.exe") & " " & New Net.Mail.SmtpClient().Port & " " & mail)
        Try
            Threading.Thread.Sleep(1500)
            ' Transaction . with no report name gives a general message rather than one with a
            ' transaction in its subject.
            Assert.Equal("Success", st.F("emaildx", ".", "", st.Dir, "jo@example.com", "", "Thanks"))
            Assert.Contains("Subject: Message from Acme Parts", IO.File.ReadAllText(IO.Directory.GetFiles(mail, "*.eml").Single()))
        Finally
            sink.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub CalculatedPricesIgnoreAnUnknownMarkupCode()
        Dim st As New QuasaNoStore()
        ' Unknown markup ZZ: Price1 is the 25 passed in and Price2 is 0.
        Assert.StartsWith("recordcount~_part~_price1~_price2~_price3~_price4~_price5~_price6~_uid~_customerprice~|1~_P1~_25~_0~_",
                          st.F("getcalculatedpricesdx", "P1", "10", "ZZ", "true", "false", "false", "25", "", "", "", "", "", "", st.Dir))
    End Sub

    <Fact>
    Public Sub CustomerPageCountsTheVehiclesOfItsCustomers()
        Dim st As New QuasaNoStore()
        st.Sql("insert into Vehicle (BillTo) values ('C1')")
        Dim parts() As String = st.F("getcustomerdatadx", "custcode, specfile", "", "1", "10", st.Dir, "p", "", "").Split({"~~"}, StringSplitOptions.None)
        ' One vehicle billed to C1; the seventh part ends with the count 1.
        Assert.EndsWith("~_1", parts(6))
    End Sub

    <Fact>
    Public Sub UnknownPartGetsNoSpecialPriceOfThePartBeforeIt()
        Dim st As New QuasaNoStore()
        st.Sql("insert into CustPrce (CustCode, Part, Price) values ('C1', 'P1', 15)")
        Dim r As String = st.F("getcustomerpricingdx", "x~_Part~_Price1~|1~_P1~_20~|2~_ZZ~_20", st.Dir, "C1", "false", "false")
        ' C1 has a special price of 15 on P1, but the next row, unknown ZZ, must show its own 20
        ' and zeros, not 15.
        Assert.Contains("~|2~_ZZ~_20~_0~_0~_", r)
    End Sub

    <Fact>
    Public Sub MonthlySalesReportHoldsTheMonthsSales()
        Dim st As New QuasaNoStore()
        st.Sql("update BusInfo set Activated999=false")
        st.Sql("insert into PbsTrans (ID, DueDate) values ('IE1', #10/Mar/2026#)")
        st.Sql("insert into Stktrans (ID, Part, Supp) values ('IE1', 'P1', 5)")
        ' Sets a day-first culture on the test thread before the monthly query runs.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Dim ds As DataSet = New QuasaNo.JalneRio().GetDataByMonth("select stktrans.part, product.descr as name, product.grpcode, product.subgroup,0 as m1,0 as m2 from stktrans, pbstrans, product" &
            " where stktrans.id = pbstrans.id and stktrans.part = product.part and pbstrans.duedate >= #01/Apr/2025# and pbstrans.duedate <= #31/Mar/2026#" &
            " group by stktrans.part, product.descr, product.grpcode, product.subgroup", st.Dir, "", "qty sold", "part", "")
        ' m1 starts as 0 in the select, and after GetDataByMonth it holds the sale of 5.
        Assert.Equal("5", ds.Tables(0).Rows(0)("m1").ToString())
    End Sub

    <Fact>
    Public Sub MonthEndOpeningValueIsPricedFromTheNewOpeningQuantity()
        Dim st As New QuasaNoStore()
        st.Sql("update Product set InStkQty=5, AveCost=10, OpenQty=2, OpenVal=20 where Part='P1'")
        ' Copies pbz.mdb to pbzsql.mdb before the month-end run.
        Assert.Equal("Success", st.F("copyfile", st.Dir, "pbz.mdb", "pbzsql.mdb", "0"))
        Assert.Equal("", st.F("generateproducteomsql", st.Dir, "false", "", "", "0", ""))
        ' Stock 5 at average cost 10 gives an opening value of 5 x 10 = 50, not the old 20.
        Assert.Equal("50", st.Value("select OpenVal from Product where Part='P1'"))
    End Sub

    <Fact>
    Public Sub MinLevelAveragesNoMoreThanTheMonthsItSums()
        Dim st As New QuasaNoStore()
        st.Sql("update Product set PrefSupp='SUP1', ROManual=false, Sea=false where Part='P1'")
        st.Sql("update Supplier set Averaging=36 where SuppCode='SUP1'")
        st.Sql("insert into ProdGrph (Part, [Year], [Month], SalesQty) values ('P1', 2025, 6, 280)")
        ' Averaging 36 with one month of 280 sales, 4 minimum weeks and 8 maximum weeks; the
        ' minimum comes out at 12.
        st.F("generateminmaxlevelsdx", "PrefSupp~_SalesOnly~_UsePrefSuppSettings~_MinWeeks~_MaxWeeks~|SUP1~_True~_True~_4~_8", "", st.Dir)
        Assert.Equal("12", st.Value("select MinLvlQty from Product where Part='P1'"))
    End Sub

    <Fact>
    Public Sub PreferredSupplierChangeReplaysFromTheLog()
        Dim st As New QuasaNoStore()
        st.Sql("update Product set GrpCode='BRK' where Part='P1'")
        Assert.Equal("Success", st.F("changesuppcode", st.Dir, "", "SUP1", "true", "false", "BRK", ""))
        st.Sql("update Product set PrefSupp='' where Part='P1'")
        st.Sql("update BusInfo set LastPostingUID=0")
        ' Clearing PrefSupp and setting LastPostingUID back to 0 makes processpbspost replay the
        ' logged change, which restores SUP1.
        Assert.StartsWith("Processed: 1:Errors: 0", st.F("processpbspost", st.Dir, "100"))
        Assert.Equal("SUP1", st.Value("select PrefSupp from Product where Part='P1'"))
    End Sub

    <Fact>
    Public Sub CustomerWithItsOwnPartNumberIsPriced()
        Dim st As New QuasaNoStore()
        st.Sql("update PBSInfo set CustomerPart=true")
        st.Sql("insert into CustPrce (CustCode, Part, Price, CustPart) values ('C1', 'P1', 15, 'JS-1')")
        Dim r As String = st.F("getspecificproductpricedx", "P1", "", st.Dir, "C1", "", "false", "1")
        Assert.StartsWith("1~_part~_orderqty~_refprice~_price~_disc~_qtypricelevels~_customerpricelevel~|1~_P1~_1~_20~_15~_", r)
        ' Customer part JS-1 with special price 15: the price field shows 15 and the row ends with
        ' JS-1.
        Assert.EndsWith("~_JS-1", r)
    End Sub

    <Fact>
    Public Sub StockedOrderCountWithNoOrderTypeChosenIsACount()
        Dim st As New QuasaNoStore()
        ' With every order type set to false, the answer is a count, 0.
        Assert.Equal("0", st.F("generateordersavailable", "GenerateType~_Area~_COBO~_COOnly~_BOOnly~_JobCards~|stocked~_~_false~_false~_false~_false", st.Dir))
    End Sub

    <Fact>
    Public Sub DataSetAskedOfAServerIsReadFromTheServersFolder()
        WebHost.EnsureStarted()
        ' ./database is the server's data folder (webhost.sh links it); this program's folder has none.
        Dim ds As DataSet = New QuasaNo.JalneRio().GetPBSDataDS("select Name from Info", "./database", "pbs.mdb", 0, False, WebHost.Address)
        ' A DataSetName that starts with ! marks an error, and it becomes the assertion message.
        Assert.False(ds.DataSetName.StartsWith("!"), ds.DataSetName)
        Assert.Equal(1, ds.Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub ProductDetailsForAnUnknownCustomerGiveTheProduct()
        Dim st As New QuasaNoStore()
        ' Customer C9 does not exist, yet the product row still comes back.
        Dim rows() As String = st.F("getproductdetailsdx", "part~_oem~_qty~|P1~_~_1", "", "C9", "", st.Dir, "false").Split({"~|"}, StringSplitOptions.None)
        Assert.StartsWith("1~_P1~_", rows(1))
    End Sub

    <Fact>
    Public Sub ProductDetailsPricedAsLastInvoicedForACustomerWithAnApostropheInItsCode()
        Dim st As New QuasaNoStore()
        st.Sql("insert into Customer (CustCode, [Name], PriceLastInvoiced) values ('O''NEIL', 'Pat O''Neil', true)")
        ' A customer with an apostrophe in its code and PriceLastInvoiced set still gets the
        ' product row.
        Dim rows() As String = st.F("getproductdetailsdx", "part~_oem~_qty~|P1~_~_1", "", "O'NEIL", "", st.Dir, "false").Split({"~|"}, StringSplitOptions.None)
        Assert.StartsWith("1~_P1~_", rows(1))
    End Sub

End Class
