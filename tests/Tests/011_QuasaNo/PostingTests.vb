' Posting jobs of 011 (getFunction "updatetransactiondx", as 013 forwards them), and the posting log.
Public Class QuasaNoPostingTests

    ''' <summary>
    ''' Builds a goods-in from supplier SUP1: a header of field names and one of values, then line
    ''' field names and two lines, every field split by "~_". P1 arrives 5 at nett 10 (PreTax 50)
    ''' and P2 arrives 3 at nett 10 (PreTax 30). The header carries SubTotal 100, tax 10 and Total
    ''' 110. Several tests post this first and take their starting stock and balances from it, so a
    ''' changed quantity or total here moves their expected figures.
    ''' </summary>
    Private Shared Function GoodsIn(st As QuasaNoStore) As String
        Return st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_SuppCode~_DueDate~_PbsDate~_InvNo~_SubTotal~_SalesTax~_Total~_PBSUser~_BatchID",
            "GI~_SUP1~_10/03/2026~_10/03/2026~_INV100~_100~_10~_110~_admin~_1",
            "Part~_Desc~_Supp~_Ord~_Nett~_PreTax~_SalesTax~_Price1~_UID",
            "P1~_Part P1~_5~_5~_10~_50~_5~_20~_0", "P2~_Part P2~_3~_3~_10~_30~_3~_20~_0"), "GI", st.Dir)
    End Function

    ''' <summary>
    ''' A fresh store has no stock, so each InStkQty equals the quantity received: 5 for P1 and 3
    ''' for P2. There is one GI row in Stktrans per line, two in all. The supplier's Total takes the
    ''' header Total of 110, tax included, and the purchase graph records P1's 5. The returned ID
    ''' GI1 is the type code followed by the first number.
    ''' </summary>
    <Fact>
    Public Sub GoodsInRaisesStockAndWritesTransactions()
        Dim st As New QuasaNoStore()
        Assert.Equal("GI1", GoodsIn(st))
        Assert.Equal("5", st.Value("select InStkQty from Product where Part='P1'"))
        Assert.Equal("3", st.Value("select InStkQty from Product where Part='P2'"))
        Assert.Equal("2", st.Value("select count(*) from Stktrans where TrnType='GI'", "o"))
        Assert.Equal("110", st.Value("select Total from Supplier where SuppCode='SUP1'"))
        Assert.Equal("5", st.Value("select PurchQty from ProdGrph where Part='P1'"))
    End Sub

    ''' <summary>
    ''' Builds an invoice of type IE to C1, billed to C1, for 2 of P1 at price 20: nett 40, tax 4,
    ''' total 44. AdjustStock is 1, so stock is expected to move. Paymethod and InvPaid are 0, which
    ''' leaves the whole 44 owing.
    ''' </summary>
    Private Shared Function Invoice(st As QuasaNoStore) As String
        Return st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_CustCode~_BillTo~_DueDate~_PbsDate~_PackSlip~_SubTotal~_SalesTax~_Total~_PbsUser~_BatchID~_InvType~_Paymethod~_InvPaid~_AdjustStock",
            "IE~_C1~_C1~_10/03/2026~_10/03/2026~_A100~_40~_4~_44~_admin~_7~_I~_0~_0~_1",
            "Part~_Desc~_Supp~_Ord~_Nett~_Price~_UnitCost~_TaxCode~_UID",
            "P1~_Part P1~_2~_2~_40~_20~_10~_G~_0"), "IE", st.Dir)
    End Function

    ''' <summary>
    ''' Stock goes from the goods-in's 5, less the 2 invoiced, to 3. The customer's Total rises by
    ''' the full 44 including tax, while the sales graph holds only the 40 before tax.
    ''' </summary>
    <Fact>
    Public Sub InvoiceTakesStockAndChargesTheCustomer()
        Dim st As New QuasaNoStore()
        GoodsIn(st)
        Assert.Equal("IE1", Invoice(st))
        Assert.Equal("3", st.Value("select InStkQty from Product where Part='P1'"))
        Assert.Equal("44", st.Value("select Total from Customer where CustCode='C1'"))
        Assert.Equal("40", st.Value("select SalesVal from CustGrph where CustCode='C1'"))
    End Sub

    ''' <summary>
    ''' Only the invoice is posted here. The receipt of 30 is applied to IE1 through its line (ID
    ''' IE1, Apply 30). Unpaid goes from 44 − 30 to 14, the customer's Total drops to the same 14
    ''' and LastPdAmt keeps the 30. The receipt comes back as CR2, the number after the invoice's 1.
    ''' </summary>
    <Fact>
    Public Sub ReceiptPaysPartOfTheInvoice()
        Dim st As New QuasaNoStore()
        Invoice(st)
        Assert.Equal("CR2", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_CustCode~_DueDate~_PbsDate~_Received~_Discount~_PmtType~_PBSUser~_BatchID",
            "CR~_C1~_10/03/2026~_10/03/2026~_30~_0~_1~_admin~_3", "ID~_Amount~_Apply~_UID", "IE1~_0~_30~_1"), "CR", st.Dir))
        Assert.Equal("14", st.Value("select Unpaid from Pbstrans where ID='IE1'", "o"))
        Assert.Equal("30", st.Value("select LastPdAmt from Customer where CustCode='C1'"))
        Assert.Equal("14", st.Value("select Total from Customer where CustCode='C1'"))
    End Sub

    ''' <summary>
    ''' The same pattern on the supplier side: 30 applied to GI1 leaves 110 − 30 = 80 unpaid on the
    ''' goods-in and 80 as the supplier Total. The payment is numbered SP2, following GI1.
    ''' </summary>
    <Fact>
    Public Sub SupplierPaymentLowersTheSupplierTotal()
        Dim st As New QuasaNoStore()
        GoodsIn(st)
        Assert.Equal("SP2", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_SuppCode~_DueDate~_PbsDate~_Received~_Discount~_Presented~_PBSUser~_BatchID",
            "SP~_SUP1~_10/03/2026~_10/03/2026~_30~_0~_0~_admin~_3", "ID~_Amount~_Apply~_UID", "GI1~_0~_30~_1"), "SP", st.Dir))
        Assert.Equal("80", st.Value("select Unpaid from Pbstrans where ID='GI1'", "o"))
        Assert.Equal("80", st.Value("select Total from Supplier where SuppCode='SUP1'"))
    End Sub

    ''' <summary>
    ''' No goods-in comes first, so selling 1 of P2 leaves InStkQty at 0 − 1 = −1; stock is allowed
    ''' to go below zero. InvPaid and Tendered both equal the Total of 22, so C2 ends owing 0. A
    ''' point-of-sale posting returns an invoice ID, IE1.
    ''' </summary>
    <Fact>
    Public Sub PointOfSaleIsPaidAtOnce()
        Dim st As New QuasaNoStore()
        Dim r = st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_CustCode~_DueDate~_PbsDate~_SubTotal~_SalesTax~_Total~_UserID~_BatchID~_Paymethod~_InvPaid~_Tendered~_QOIType",
            "POS~_C2~_10/03/2026~_10/03/2026~_20~_2~_22~_admin~_9~_1~_22~_22~_I",
            "Part~_Desc~_Supp~_Ord~_Nett~_Price~_UnitCost~_TaxCode~_UID",
            "P2~_Part P2~_1~_1~_20~_20~_10~_G~_0"), "POS", st.Dir)
        Assert.Equal("IE1", r)
        Assert.Equal("-1", st.Value("select InStkQty from Product where Part='P2'"))
        Assert.Equal("0", st.Value("select Total from Customer where CustCode='C2'"))
    End Sub

    ''' <summary>
    ''' A return to supplier with AdjustStock 1 sends 2 of P1 back, 5 − 2 = 3. The supplier Total
    ''' falls by the return's total of 22, 110 − 22 = 88, and the return is numbered GIR1.
    ''' </summary>
    <Fact>
    Public Sub ReturnToSupplierTakesStockBack()
        Dim st As New QuasaNoStore()
        GoodsIn(st)
        Assert.Equal("GIR1", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_SuppCode~_DueDate~_PbsDate~_RFCNo~_SubTotal~_SalesTax~_Total~_PBSUser~_BatchID~_AdjustStock",
            "RFC~_SUP1~_10/03/2026~_10/03/2026~_R1~_20~_2~_22~_admin~_2~_1",
            "Part~_Desc~_Supp~_Ord~_Nett~_PreTax~_SalesTax~_UID",
            "P1~_Part P1~_2~_2~_10~_20~_2~_0"), "RFC", st.Dir))
        Assert.Equal("3", st.Value("select InStkQty from Product where Part='P1'"))
        Assert.Equal("88", st.Value("select Total from Supplier where SuppCode='SUP1'"))
    End Sub

    ' Another user's lock, as the database reports it: every delete (update, insert) of a row of that table fails.
    Private Shared Sub Lock(st As QuasaNoStore, db As String, what As String)
        ' Runs the sqlite3 command-line tool on the file Dir/db.mdb with one statement. It creates
        ' a trigger named lk that aborts before each statement of the kind in what, for example
        ' "update on Stktrans". WaitForExit makes sure the trigger exists before the caller goes
        ' on. The trigger name is fixed, so a second call on the same file would fail to create
        ' it; each store here is locked at most once.
        Process.Start("sqlite3", st.Dir & "/" & db & ".mdb ""create trigger lk before " & what & " begin select raise(abort, 'locked'); end""").WaitForExit()
    End Sub

    ' A posted return (GIR1) of two P1 against goods-in GI1, deleted by the engine's DeleteRFC.
    Private Shared Function ReturnDeleted(st As QuasaNoStore, adjustStock As String, Optional locked As String = "", Optional db As String = "pbo") As String
        ' The return line carries ApplyID GI1, which ties its 2 units to the goods-in line.
        ' Undoing that link (RfcQty) is part of what the deletion must do.
        GoodsIn(st)
        Assert.Equal("GIR1", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_SuppCode~_DueDate~_PbsDate~_RFCNo~_SubTotal~_SalesTax~_Total~_PBSUser~_BatchID~_AdjustStock",
            "RFC~_SUP1~_10/03/2026~_10/03/2026~_R1~_20~_2~_22~_admin~_2~_" & adjustStock,
            "Part~_Desc~_Supp~_Ord~_Nett~_PreTax~_SalesTax~_ApplyID~_UID",
            "P1~_Part P1~_2~_2~_10~_20~_2~_GI1~_0"), "RFC", st.Dir))
        ' In a string comparison any non-empty text is greater than "", so the default posts and
        ' deletes with no lock. The lock goes in only after the return is posted, which lets the
        ' posting succeed and makes only the deletion meet the failing statements.
        If locked > "" Then Lock(st, db, locked)
        ' DeleteRFC is pointed at the store's directory and the return's ID. Its Status is what
        ' callers check: "Completed..." when the deletion finishes, and text beginning with "!"
        ' when it does not.
        Dim d As New QuasaNo.DeleteRFC With {.dbLocation = st.Dir, .dxTransaction = "GIR1"}
        d.ProcessTransaction()
        Return d.Status
    End Function

    ''' <summary>
    ''' With AdjustStock 0 the return never took stock, so P1 stays at the goods-in's 5 before and
    ''' after the deletion. A deletion that put 2 back anyway would give 7.
    ''' </summary>
    <Fact>
    Public Sub ReturnNotAdjustingStockIsDeletedWithoutTouchingTheStock()
        Dim st As New QuasaNoStore()
        Assert.Equal("Completed...", ReturnDeleted(st, "0"))
        Assert.Equal("5", st.Value("select InStkQty from Product where Part='P1'"))
    End Sub

    ''' <summary>
    ''' With AdjustStock 1 the return took P1 to 3, and the deletion brings it back to 5. The
    ''' goods-in line's RfcQty returns to 0, so its units can be returned again, and no Stktrans
    ''' rows remain for GIR1.
    ''' </summary>
    <Fact>
    Public Sub DeletedReturnPutsItsStockBackAndFreesTheGoodsInLine()
        Dim st As New QuasaNoStore()
        Assert.Equal("Completed...", ReturnDeleted(st, "1"))
        Assert.Equal("5", st.Value("select InStkQty from Product where Part='P1'"))
        Assert.Equal("0", st.Value("select RfcQty from Stktrans where ID='GI1' and Part='P1'", "o"))
        Assert.Equal("0", st.Value("select count(*) from Stktrans where ID='GIR1'", "o"))
        ' it comes off the purchase graph of its own month
        Assert.Equal("5", st.Value("select PurchQty from ProdGrph where Part='P1' and [Year]=2026 and [Month]=3"))
        ' A single ProdGrph row for P1 means the reversal went into the existing month's row
        ' instead of creating another.
        Assert.Equal("1", st.Value("select count(*) from ProdGrph where Part='P1'"))
    End Sub

    ''' <summary>
    ''' Each case blocks one kind of statement the deletion needs: deleting or updating Stktrans
    ''' rows or deleting the Pbstrans row in pbo, or inserting a ProdLcn row in pbs. SyncLocationQty
    ''' is switched on so that location rows are part of the work. In every case the status begins
    ''' with "!", P1 keeps the 3 left after the return, and the GIR1 line is still there, so a
    ''' failure partway leaves stock and lines as they were.
    ''' </summary>
    <Theory>
    <InlineData("delete on Stktrans", "pbo")>
    <InlineData("update on Stktrans", "pbo")>
    <InlineData("delete on Pbstrans", "pbo")>
    <InlineData("insert on ProdLcn", "pbs")>
    Public Sub ReturnWhoseLinesCannotBeChangedStaysWithItsStock(locked As String, db As String)
        Dim st As New QuasaNoStore()
        st.Sql("update BusInfo set SyncLocationQty=true")
        Assert.StartsWith("!", ReturnDeleted(st, "1", locked, db))
        Assert.Equal("3", st.Value("select InStkQty from Product where Part='P1'"))
        Assert.Equal("1", st.Value("select count(*) from Stktrans where ID='GIR1'", "o"))
    End Sub

    ''' <summary>
    ''' Consignment areas are on with MAIN as the warehouse, and both the goods-in of 5 and the
    ''' return of 2 name MAIN in CsgnList. After the deletion, MAIN's ProdCsgn row and the product
    ''' total both read 5. The stock therefore went back to the area it came from as well as to the
    ''' product.
    ''' </summary>
    <Fact>
    Public Sub DeletedReturnPutsTheStockBackInItsConsignmentArea()
        Dim st As New QuasaNoStore()
        st.Sql("update Info set CsgnYN=true, CsgnWH='MAIN'")
        st.Sql("insert into CsgnArea (Area) values ('MAIN')")
        Assert.Equal("GI1", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_SuppCode~_DueDate~_PbsDate~_InvNo~_SubTotal~_SalesTax~_Total~_PBSUser~_BatchID~_CsgnList",
            "GI~_SUP1~_10/03/2026~_10/03/2026~_INV100~_50~_5~_55~_admin~_1~_MAIN",
            "Part~_Desc~_Supp~_Ord~_Nett~_PreTax~_SalesTax~_Price1~_UID", "P1~_Part P1~_5~_5~_10~_50~_5~_20~_0"), "GI", st.Dir))
        Assert.Equal("GIR1", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_SuppCode~_DueDate~_PbsDate~_RFCNo~_SubTotal~_SalesTax~_Total~_PBSUser~_BatchID~_AdjustStock~_CsgnList",
            "RFC~_SUP1~_10/03/2026~_10/03/2026~_R1~_20~_2~_22~_admin~_2~_1~_MAIN",
            "Part~_Desc~_Supp~_Ord~_Nett~_PreTax~_SalesTax~_UID", "P1~_Part P1~_2~_2~_10~_20~_2~_0"), "RFC", st.Dir))
        Dim d As New QuasaNo.DeleteRFC With {.dbLocation = st.Dir, .dxTransaction = "GIR1"}
        d.ProcessTransaction()
        Assert.Equal("Completed...", d.Status)
        Assert.Equal("5", st.Value("select InStkQty from ProdCsgn where Part='P1' and Area='MAIN'"))
        Assert.Equal("5", st.Value("select InStkQty from Product where Part='P1'"))
    End Sub

    ''' <summary>
    ''' GLInfo puts the ledger date inside a July-to-June year with the prior month locked, and type
    ''' A is a debit type. This journal is raw text: fields are split by "~_" and rows by "~|", with
    ''' the header row first. Debiting 100 by 10 and crediting 200 by 10 under one GLID returns "1".
    ''' </summary>
    <Fact>
    Public Sub LedgerJournalDebitsOneAccountAndCreditsTheOther()
        Dim st As New QuasaNoStore()
        st.Sql("update GLInfo set GLDate=#10/Mar/2026#, YearStartDate=#01/Jul/2025#, YearEndDate=#30/Jun/2026#, DateLocked=#28/Feb/2026#")
        st.Sql("insert into GLType (GLType, Debit) values ('A', true)")
        st.Sql("insert into GLedger (GLCode, [Name], Type) values ('100', 'Bank', 'A')")
        st.Sql("insert into GLedger (GLCode, [Name], Type) values ('200', 'Sales', 'A')")
        Assert.Equal("1", st.F("updatetransactiondx", "GLCode~_Debit~_Credit~_DueDate~_Reference~_GLID~|" &
                               "100~_10~_0~_10/03/2026~_J1~_1~|200~_0~_10~_10/03/2026~_J1~_1", "GLJ", st.Dir))
        ' The balances read +10 for 100 and −10 for 200, debit minus credit, since both codes are
        ' of the debit type A.
        Assert.Equal("10", st.F("calcglbalance", st.Dir, "100", "10/03/2026", "1"))
        Assert.Equal("-10", st.F("calcglbalance", st.Dir, "200", "10/03/2026", "1"))
        ' a journal to an unknown code is refused, and the next posting (on another thread, as 013 runs each call) goes through
        Assert.StartsWith("!Error-GL Journals GLCode: 9999 not found", st.F("updatetransactiondx", "GLCode~_Debit~_Credit~_DueDate~_Reference~_GLID~|" &
                          "9999~_10~_0~_10/03/2026~_J2~_1~|200~_0~_10~_10/03/2026~_J2~_1", "GLJ", st.Dir))
        ' Task.Run(...).Result blocks until the invoice has posted on a pool thread. It still gets
        ' IE1 because neither journal used the invoice counter.
        Assert.Equal("IE1", Task.Run(Function() Invoice(st)).Result)
    End Sub

    ''' <summary>
    ''' A supplier order for 4 of P2 puts 4 on order. Posting the bare ID SO1 as type SOX deletes
    ''' it, returns the same ID and takes the on-order quantity back to 0.
    ''' </summary>
    <Fact>
    Public Sub SupplierOrderIsRaisedThenDeleted()
        Dim st As New QuasaNoStore()
        Assert.Equal("SO1", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_SuppCode~_DueDate~_PbsDate~_SubTotal~_SalesTax~_Total~_PBSUser~_BatchID",
            "SO~_SUP1~_10/03/2026~_10/03/2026~_100~_10~_110~_admin~_12", "Part~_Desc~_Supp~_Ord~_Nett~_UID", "P2~_Part P2~_4~_4~_40~_0"), "SO", st.Dir))
        Assert.Equal("4", st.Value("select SuppOrdQty from Product where Part='P2'"))
        Assert.Equal("SO1", st.F("updatetransactiondx", "SO1", "SOX", st.Dir))
        Assert.Equal("0", st.Value("select SuppOrdQty from Product where Part='P2'"))
    End Sub

    ''' <summary>
    ''' The inserted line CO5 for P2 is marked with LaybyOrd '1', so deleting SO1 has to update that
    ''' Stktrans row, and the lock makes every such update fail. DeleteSupplierOrder then reports a
    ''' status beginning with "!". Both the on-order 4 and CO5's mark stay as they were.
    ''' </summary>
    <Fact>
    Public Sub SupplierOrderWhoseCustomerLineIsLockedIsNotDeleted()
        Dim st As New QuasaNoStore()
        Assert.Equal("SO1", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_SuppCode~_DueDate~_PbsDate~_SubTotal~_SalesTax~_Total~_PBSUser~_BatchID",
            "SO~_SUP1~_10/03/2026~_10/03/2026~_100~_10~_110~_admin~_12", "Part~_Desc~_Supp~_Ord~_Nett~_UID", "P2~_Part P2~_4~_4~_40~_0"), "SO", st.Dir))
        ' a customer's order line waiting on it
        st.Sql("insert into Stktrans (ID, Part, Ord, LaybyOrd) values ('CO5', 'P2', 1, '1')", "o")
        Lock(st, "pbo", "update on Stktrans")
        Dim d As New QuasaNo.DeleteSupplierOrder With {.dbLocation = st.Dir, .dxTransaction = "SO1"}
        d.ProcessTransaction()
        Assert.StartsWith("!", d.Status)
        Assert.Equal("4", st.Value("select SuppOrdQty from Product where Part='P2'"))
        Assert.Equal("1", st.Value("select LaybyOrd from Stktrans where ID='CO5'", "o"))
    End Sub

    ''' <summary>
    ''' Customer order CO5 has a header, two lines and one COInv row per part with status CO.
    ''' Posting CO5 as COX removes the header and turns both COInv rows to DEL, one for each line.
    ''' The returned text isn't checked.
    ''' </summary>
    <Fact>
    Public Sub CustomerOrderDeleteMarksEachLinesInvoiceRow()
        Dim st As New QuasaNoStore()
        st.Sql("insert into Pbstrans (ID, TrnType, CustCode) values ('CO5', 'CO', 'C1')", "o")
        st.Sql("insert into Stktrans (ID, Part, Ord, Price) values ('CO5', 'P1', 1, 20)", "o")
        st.Sql("insert into Stktrans (ID, Part, Ord, Price) values ('CO5', 'P2', 1, 20)", "o")
        st.Sql("insert into COInv (CustCode, PackSlip, Part, Status) values ('C1', '5', 'P1', 'CO')")
        st.Sql("insert into COInv (CustCode, PackSlip, Part, Status) values ('C1', '5', 'P2', 'CO')")
        st.F("updatetransactiondx", "CO5", "COX", st.Dir)
        Assert.Equal("0", st.Value("select count(*) from Pbstrans where ID='CO5'", "o"))
        Assert.Equal("2", st.Value("select count(*) from COInv where Status='DEL'"))
    End Sub

    ''' <summary>
    ''' A consignment receipt (SC) of 1 P1 into an empty store gives InStkQty 1, the same effect on
    ''' stock as a goods-in.
    ''' </summary>
    <Fact>
    Public Sub ConsignmentGoodsInAddsStock()
        Dim st As New QuasaNoStore()
        Assert.Equal("SC1", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_SuppCode~_DueDate~_PbsDate~_InvNo~_SubTotal~_SalesTax~_Total~_PBSUser~_BatchID",
            "SC~_SUP1~_10/03/2026~_10/03/2026~_INV9~_10~_1~_11~_admin~_14",
            "Part~_Desc~_Supp~_Ord~_Nett~_PreTax~_SalesTax~_UID", "P1~_Part P1~_1~_1~_10~_10~_1~_0"), "SC", st.Dir))
        Assert.Equal("1", st.Value("select InStkQty from Product where Part='P1'"))
    End Sub

    ''' <summary>
    ''' P1 is given 5 first. Building 1 kit of P3 from a line of 2 P1 takes P1 to 3 and adds 1 to
    ''' P3.
    ''' </summary>
    <Fact>
    Public Sub KitIsBuiltFromItsParts()
        Dim st As New QuasaNoStore()
        st.Sql("update Product set InStkQty=5 where Part='P1'")
        Assert.Equal("KM1", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_KitPart~_KitQty~_DueDate~_PbsDate~_PBSUser", "KM~_P3~_1~_10/03/2026~_10/03/2026~_admin",
            "Part~_Desc~_Qty~_UID", "P1~_Part P1~_2~_0"), "KM", st.Dir))
        Assert.Equal("3", st.Value("select InStkQty from Product where Part='P1'"))
        Assert.Equal("1", st.Value("select InStkQty from Product where Part='P3'"))
    End Sub

    ''' <summary>
    ''' A Vehicle row with Rego C1 billed to C1 is set up before the workshop posting. With InvType
    ''' J the WT posting becomes job card JC1, which puts P2's 2 on JCOrdQty instead of selling
    ''' them. Posting JC1 as JCX releases the 2 and removes the header.
    ''' </summary>
    <Fact>
    Public Sub JobCardReservesStockUntilDeleted()
        Dim st As New QuasaNoStore()
        st.Sql("insert into Vehicle (Rego, Billto) values ('C1', 'C1')")
        Assert.Equal("JC1", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_CustCode~_BillTo~_DueDate~_PbsDate~_SubTotal~_SalesTax~_Total~_PbsUser~_BatchID~_InvType",
            "WT~_C1~_C1~_10/03/2026~_10/03/2026~_40~_4~_44~_admin~_8~_J",
            "Part~_Desc~_Supp~_Ord~_Nett~_Price~_UnitCost~_TaxCode~_PartsLabour~_UID",
            "P2~_Part P2~_2~_2~_40~_20~_10~_G~_P~_0"), "WT", st.Dir))
        Assert.Equal("2", st.Value("select JCOrdQty from Product where Part='P2'"))
        Assert.Equal("JC1", st.F("updatetransactiondx", "JC1", "JCX", st.Dir))
        Assert.Equal("0", st.Value("select JCOrdQty from Product where Part='P2'"))
        Assert.Equal("0", st.Value("select count(*) from Pbstrans where ID='JC1'", "o"))
    End Sub

    ''' <summary>
    ''' The result is trimmed before the comparison because it may come back padded. One line moves
    ''' from area A to area B with status T. BTX on BT1 then removes both the line and the header.
    ''' </summary>
    <Fact>
    Public Sub BranchTransferIsCancelledWithItsLines()
        Dim st As New QuasaNoStore()
        Assert.Equal("BT1", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_FromArea~_ToArea~_Status~_DueDate~_PbsDate~_UserID", "BT~_A~_B~_T~_10/03/2026~_10/03/2026~_admin",
            "Part~_Desc~_Qty~_Lne~_UID", "P1~_Part P1~_2~_1~_0"), "BT", st.Dir).Trim())
        Assert.Equal("1", st.Value("select count(*) from Stktrans where ID='BT1'", "o"))
        Assert.Equal("BT1", st.F("updatetransactiondx", "BT1", "BTX", st.Dir))
        Assert.Equal("0", st.Value("select count(*) from Stktrans where ID='BT1'", "o"))
        Assert.Equal("0", st.Value("select count(*) from Pbstrans where ID='BT1'", "o"))
    End Sub

    ''' <summary>
    ''' Two separate stores are used. The goods-in is posted in st, and appendpbspostdata reports
    ''' one entry written for the backup's directory. processpbspost in the backup then replays it
    ''' with no errors, which gives the backup the same P1 stock of 5.
    ''' </summary>
    <Fact>
    Public Sub PostingLogIsAppendedElsewhereAndReplayed()
        Dim st As New QuasaNoStore(), backup As New QuasaNoStore()
        GoodsIn(st)
        Assert.Equal("Success: 1", st.F("appendpbspostdata", "", st.Dir, backup.Dir, "100"))
        Assert.StartsWith("Processed: 1:Errors: 0", backup.F("processpbspost", backup.Dir, "100"))
        Assert.Equal("5", backup.Value("select InStkQty from Product where Part='P1'"))
    End Sub

    ''' <summary>
    ''' The order is generated from back orders in the store itself rather than through
    ''' updatetransactiondx.
    ''' </summary>
    <Fact>
    Public Sub CustomerOrderFromBackOrdersReplaysFromTheLog()
        Dim st As New QuasaNoStore()
        st.F("generatecofrombo", "CustCode~_PackSlip~_OrderNo~_Parts~|C1~_~_~_99", st.Dir, "A", "", "", "false")
        ' Resetting LastPostingUID to 0 makes processing start over, so the entry left by the
        ' generated order is picked up and replayed with no errors.
        st.Sql("update BusInfo set LastPostingUID=0")
        Assert.StartsWith("Processed: 1:Errors: 0", st.F("processpbspost", st.Dir, "100"))
    End Sub

    ''' <summary>
    ''' Both stores get the same vehicle row, so the replay meets the same data as the first
    ''' posting. After the replay the backup holds JCOrdQty 2, the reservation of a job card, and
    ''' not a sale's effect on stock.
    ''' </summary>
    <Fact>
    Public Sub JobCardReplaysFromTheLogAsAJobCard()
        Dim st As New QuasaNoStore(), backup As New QuasaNoStore()
        st.Sql("insert into Vehicle (Rego, Billto) values ('C1', 'C1')")
        backup.Sql("insert into Vehicle (Rego, Billto) values ('C1', 'C1')")
        Assert.Equal("JC1", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_CustCode~_BillTo~_DueDate~_PbsDate~_SubTotal~_SalesTax~_Total~_PbsUser~_BatchID~_InvType",
            "WT~_C1~_C1~_10/03/2026~_10/03/2026~_40~_4~_44~_admin~_8~_J",
            "Part~_Desc~_Supp~_Ord~_Nett~_Price~_UnitCost~_TaxCode~_PartsLabour~_UID",
            "P2~_Part P2~_2~_2~_40~_20~_10~_G~_P~_0"), "WT", st.Dir))
        Assert.Equal("Success: 1", st.F("appendpbspostdata", "", st.Dir, backup.Dir, "100"))
        Assert.StartsWith("Processed: 1:Errors: 0", backup.F("processpbspost", backup.Dir, "100"))
        Assert.Equal("2", backup.Value("select JCOrdQty from Product where Part='P2'"))
    End Sub

    ''' <summary>
    ''' Code 100 is the leading part of code 1000. The journal debits 1000 by 10 and credits 100 by
    ''' 10, and each code's JnlMtd holds only its own side, +10 and −10. Had the 1000 line also been
    ''' counted under 100, 100 would show 0.
    ''' </summary>
    <Fact>
    Public Sub LedgerJournalRebalancesACodeThatIsPartOfAnother()
        Dim st As New QuasaNoStore()
        st.Sql("update GLInfo set GLDate=#10/Mar/2026#, YearStartDate=#01/Jul/2025#, YearEndDate=#30/Jun/2026#, DateLocked=#28/Feb/2026#, YearNo=2026, PeriodNo=3")
        st.Sql("insert into GLType (GLType, Debit) values ('A', true)")
        st.Sql("insert into GLedger (GLCode, [Name], Type) values ('1000', 'Stock', 'A')")
        st.Sql("insert into GLedger (GLCode, [Name], Type) values ('100', 'Bank', 'A')")
        Assert.Equal("1", st.F("updatetransactiondx", "GLCode~_Debit~_Credit~_DueDate~_Reference~_GLID~|" &
                               "1000~_10~_0~_10/03/2026~_J1~_1~|100~_0~_10~_10/03/2026~_J1~_1", "GLJ", st.Dir))
        Assert.Equal("10", st.Value("select JnlMtd from GLedger where GLCode='1000'"))
        Assert.Equal("-10", st.Value("select JnlMtd from GLedger where GLCode='100'"))
    End Sub

    ''' <summary>
    ''' The setup is cash basis at a 15 percent rate, with SUP1 marked not GST eligible. A payment
    ''' of 115 is inserted as waiting (GLStatus PBS) and posted on its own. Purchases control 400
    ''' takes the whole 115 as a debit, and GST input 420 gets 0.
    ''' </summary>
    <Fact>
    Public Sub CashBasisPaymentClaimsNoGSTFromASupplierNotEligible()
        Dim st As New QuasaNoStore()
        st.Sql("update GLInfo set GLDate=#10/Mar/2026#, YearStartDate=#01/Jul/2025#, YearEndDate=#30/Jun/2026#, DateLocked=#28/Feb/2026#, PurchCtrl='400', BankCtrl1='100', GSTInputCtrl='420'")
        st.Sql("update PBSInfo set GLCashBasis=true, TaxRateG=15")
        st.Sql("update Supplier set GstEligible=false where SuppCode='SUP1'")
        st.Sql("insert into Pbstrans (ID, TrnType, SuppCode, [Name], Received, ChequeNo, DueDate, [Date], GLStatus, Suspended) values ('SP1', 'SP', 'SUP1', 'Parts Wholesale', 115, '5', #10/Mar/2026#, #10/Mar/2026#, 'PBS', false)", "o")
        Assert.Equal("Success", st.F("updateglpost", st.Dir, "SP1"))
        Assert.Equal("115", st.Value("select Debit from GLTrn where GLCode='400'"))
        Assert.Equal("0", st.Value("select Debit from GLTrn where GLCode='420'"))
    End Sub

    ''' <summary>
    ''' A point-of-sale credit (InvType C, QOIType C) of 30 with POSLabour 10 splits into Labour −10
    ''' and Parts −(30 − 10) = −20. Both are stored negative because it is a credit.
    ''' </summary>
    <Fact>
    Public Sub PointOfSaleCreditSplitsPartsFromLabour()
        Dim st As New QuasaNoStore()
        Assert.Equal("IE1", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_CustCode~_DueDate~_PbsDate~_SubTotal~_SalesTax~_Total~_UserID~_BatchID~_Paymethod~_InvPaid~_Tendered~_POSLabour~_InvType~_QOIType",
            "POS~_C2~_10/03/2026~_10/03/2026~_30~_0~_30~_admin~_9~_1~_30~_30~_10~_C~_C",
            "Part~_Desc~_Supp~_Ord~_Nett~_Price~_UnitCost~_TaxCode~_UID",
            "P2~_Part P2~_1~_1~_30~_30~_10~_G~_0"), "POS", st.Dir))
        Assert.Equal("-10", st.Value("select Labour from Pbstrans where ID='IE1'", "o"))
        Assert.Equal("-20", st.Value("select Parts from Pbstrans where ID='IE1'", "o"))
    End Sub

    ''' <summary>
    ''' POSOrders is on and a lay-by runs 2 weeks. A sale with nothing supplied (Supp 0) and 1
    ''' back-ordered becomes customer order CO1 rather than an invoice.
    ''' </summary>
    <Fact>
    Public Sub LayByOrderShipsAfterTheLayByWeeks()
        Dim st As New QuasaNoStore()
        st.Sql("update Info set LayByWks=2")
        st.Sql("update PBSInfo set POSOrders=true")
        Assert.Equal("CO1", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_CustCode~_DueDate~_PbsDate~_SubTotal~_SalesTax~_Total~_OrderTotal~_UserID~_BatchID~_Paymethod~_InvPaid~_QOIType",
            "POS~_C2~_10/03/2026~_10/03/2026~_0~_0~_0~_22~_admin~_9~_1~_0~_I",
            "Part~_Desc~_Supp~_Ord~_BOrd~_Nett~_Price~_UnitCost~_TaxCode~_UID",
            "P2~_Part P2~_0~_1~_1~_20~_20~_10~_G~_0"), "POS", st.Dir))
        ' The ship date is the due date plus 2 × 7 = 14 days. It is read back through CDate and
        ' formatted day first, so the comparison doesn't hang on the stored format.
        Assert.Equal("24/03/2026", CDate(st.Value("select ShipDate from Pbstrans where ID='CO1'", "o")).ToString("dd/MM/yyyy"))
    End Sub

    ''' <summary>
    ''' An unrelated IE line for P2 at price 99 sits in Stktrans throughout. The helper posts a
    ''' header and one line of 2 P1 at 20 (total 40), and only the slip and the line's UID vary
    ''' between calls. The first call, with an empty slip and UID 0, creates the order, returns its
    ''' slip number and puts 40 on CustOrdVal.
    ''' </summary>
    <Fact>
    Public Sub CustomerOrderRepostTakesOffTheOldLinesValue()
        Dim st As New QuasaNoStore()
        st.Sql("insert into Stktrans (ID, Part, TrnType, Supp, Price) values ('IE9', 'P2', 'IE', 1, 99)", "o")
        Dim co = Function(slip As String, uid As String) st.F("updatecustomerorderdx", QuasaNoStore.Dx(
            "UID~_CustCode~_BillTo~_DelName~_DelAd1~_DelAd2~_DelAd3~_PackSlip~_OrderNo~_DueDate~_Reference~_SalesMan~_Courier~_ConNote~_Cartons~_Weight~_Message~_Freight~_Area~_Status~_UserID~_Paid~_Tendered~_Change~_InvoicedBy~_PackedBy~_CheckedBy~_CashDiscRate~_CashDiscAmount~_CommRate~_CommAmount~_PayDays~_PayDate~_DeptCode~_GLCode",
            "0~_C1~_C1~_~_~_~_~_" & slip & "~_ORD1~_10/03/2026~_~_~_~_~_~_~_~_0~_~_Final~_admin~_0~_0~_0~_~_~_~_~_~_~_~_~_~_~_",
            "RecordCount~_Part~_RefPart~_Description~_Status~_Ord~_Supp~_RefPrice~_Disc~_Price~_Total~_UID",
            "1~_P1~_~_Part P1~_ORD~_2~_2~_20~_~_20~_40~_" & uid), st.Dir)
        Dim slipNo As String = co("", "0")
        Assert.Equal("40", st.Value("select CustOrdVal from Product where Part='P1'"))
        ' Reposting under the same slip with the line's own UID must take the old 40 off before
        ' adding the new 40, so the value stays 40 rather than reaching 80.
        Assert.Equal(slipNo, co(slipNo, st.Value("select UID from Stktrans where ID='CO" & slipNo & "'", "o")))
        Assert.Equal("40", st.Value("select CustOrdVal from Product where Part='P1'"))
    End Sub

    ''' <summary>
    ''' Two orders are posted, one for P1 and one for P2, and only the second is reposted with its
    ''' slip and line UID.
    ''' </summary>
    <Fact>
    Public Sub CustomerOrderRepostUpdatesItsOwnOrderCopyRow()
        Dim st As New QuasaNoStore()
        Dim co = Function(part As String, slip As String, uid As String) st.F("updatecustomerorderdx", QuasaNoStore.Dx(
            "UID~_CustCode~_BillTo~_DelName~_DelAd1~_DelAd2~_DelAd3~_PackSlip~_OrderNo~_DueDate~_Reference~_SalesMan~_Courier~_ConNote~_Cartons~_Weight~_Message~_Freight~_Area~_Status~_UserID~_Paid~_Tendered~_Change~_InvoicedBy~_PackedBy~_CheckedBy~_CashDiscRate~_CashDiscAmount~_CommRate~_CommAmount~_PayDays~_PayDate~_DeptCode~_GLCode",
            "0~_C1~_C1~_~_~_~_~_" & slip & "~_ORD1~_10/03/2026~_~_~_~_~_~_~_~_0~_~_Final~_admin~_0~_0~_0~_~_~_~_~_~_~_~_~_~_~_",
            "RecordCount~_Part~_RefPart~_Description~_Status~_Ord~_Supp~_RefPrice~_Disc~_Price~_Total~_UID",
            "1~_" & part & "~_~_Part " & part & "~_ORD~_2~_2~_20~_~_20~_40~_" & uid), st.Dir)
        co("P1", "", "0")
        Dim slipNo As String = co("P2", "", "0")
        ' The UID is looked up by the order's ID, which is "CO" followed by the slip number the
        ' first post returned.
        Assert.Equal(slipNo, co("P2", slipNo, st.Value("select UID from Stktrans where ID='CO" & slipNo & "'", "o")))
        ' the first order's copy row stays its own
        Assert.Equal("1", st.Value("select count(*) from COInv where Part='P1'"))
        Assert.Equal("1", st.Value("select count(*) from COInv where Part='P2'"))
    End Sub

    ''' <summary>
    ''' The invoice record with InvType Z is posted twice, under packing slips A101 and A102, and
    ''' each result begins with CC. Each puts its 2 P1 on the customer's consigned quantity, 2 + 2 =
    ''' 4.
    ''' </summary>
    <Fact>
    Public Sub CustomerConsignmentAddsToTheProductsConsignedQuantity()
        Dim st As New QuasaNoStore()
        For Each slip In {"A101", "A102"}
            Assert.StartsWith("CC", st.F("updatetransactiondx", QuasaNoStore.Dx(
                "TransactionType~_CustCode~_BillTo~_DueDate~_PbsDate~_PackSlip~_SubTotal~_SalesTax~_Total~_PbsUser~_BatchID~_InvType~_Paymethod~_InvPaid~_AdjustStock",
                "IE~_C1~_C1~_10/03/2026~_10/03/2026~_" & slip & "~_40~_4~_44~_admin~_7~_Z~_0~_0~_1",
                "Part~_Desc~_Supp~_Ord~_Nett~_Price~_UnitCost~_TaxCode~_UID",
                "P1~_Part P1~_2~_2~_40~_20~_10~_G~_0"), "IE", st.Dir))
        Next
        Assert.Equal("4", st.Value("select CustCsgnQty from Product where Part='P1'"))
    End Sub

    ''' <summary>
    ''' P1 holds 5 in stock with 2 on customer order through line CO5, and the invoice line carries
    ''' CO5's UID so that it fills that order. With AdjustStock 0, LocalQty still reads 5.
    ''' </summary>
    <Fact>
    Public Sub InvoiceWithoutStockAdjustmentKeepsTheLocalQuantityOfAnOrderedPart()
        Dim st As New QuasaNoStore()
        st.Sql("update Product set InStkQty=5, CustOrdQty=2 where Part='P1'")
        st.Sql("insert into Stktrans (ID, TrnType, Reference, Part, Ord, Price) values ('CO5', 'CO', 'C1', 'P1', 2, 20)", "o")
        Dim uid As String = st.Value("select UID from Stktrans where ID='CO5'", "o")
        Assert.Equal("IE1", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_CustCode~_BillTo~_DueDate~_PbsDate~_PackSlip~_SubTotal~_SalesTax~_Total~_PbsUser~_BatchID~_InvType~_Paymethod~_InvPaid~_AdjustStock",
            "IE~_C1~_C1~_10/03/2026~_10/03/2026~_A100~_40~_4~_44~_admin~_7~_I~_0~_0~_0",
            "Part~_Desc~_Supp~_Ord~_Nett~_Price~_UnitCost~_TaxCode~_UID",
            "P1~_Part P1~_2~_2~_40~_20~_10~_G~_" & uid), "IE", st.Dir))
        Assert.Equal("5", st.Value("select LocalQty from Product where Part='P1'"))
    End Sub

    ''' <summary>
    ''' Another supplier, ABC, has bank details on file. SUP1's payment without a discount leaves
    ''' Bank empty on SP2, so nothing is taken from ABC's row.
    ''' </summary>
    <Fact>
    Public Sub SupplierPaymentWithoutDiscountTakesNoOtherSuppliersBank()
        Dim st As New QuasaNoStore()
        st.Sql("insert into Supplier (SuppCode, [Name], BSBNo, AcctNo) values ('ABC', 'Other Supplies', '062-000', '1234')")
        GoodsIn(st)
        Assert.Equal("SP2", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_SuppCode~_DueDate~_PbsDate~_Received~_Discount~_Presented~_PBSUser~_BatchID",
            "SP~_SUP1~_10/03/2026~_10/03/2026~_30~_0~_0~_admin~_3", "ID~_Amount~_Apply~_UID", "GI1~_0~_30~_1"), "SP", st.Dir))
        Assert.Equal("", st.Value("select Bank from Pbstrans where ID='SP2'", "o"))
    End Sub

    ''' <summary>
    ''' Location sync is on. The transfer first saves 2 of P1 out of area A, with an empty idline
    ''' and line UID 0.
    ''' </summary>
    <Fact>
    Public Sub BranchTransferResavedInTransitPutsTheOldQuantityBackInTheBin()
        Dim st As New QuasaNoStore()
        st.Sql("update BusInfo set SyncLocationQty=true")
        Dim header = "TransactionType~_FromArea~_ToArea~_Status~_DueDate~_PbsDate~_UserID~_UID", lineHeader = "Part~_Desc~_Qty~_Lne~_UID~_idline"
        Assert.Equal("BT1", st.F("updatetransactiondx", QuasaNoStore.Dx(header, "BT~_A~_B~_T~_10/03/2026~_10/03/2026~_admin~_0",
                                 lineHeader, "P1~_Part P1~_2~_1~_0~_"), "BT", st.Dir).Trim())
        Dim lineUid = st.Value("select UID from Stktrans where ID='BT1'", "o"), uid = st.Value("select UID from Pbstrans where ID='BT1'", "o")
        ' The transfer is saved again while still in transit (status T), now with 3 units and with
        ' the header's and line's UIDs; idline BT1:BT:0 refers back to the saved line. The old 2
        ' must go back to the bin before the new 3 come out: −2 + 2 − 3 = −3 in area A, where
        ' keeping the old quantity would give −5.
        Assert.Equal("BT1", st.F("updatetransactiondx", QuasaNoStore.Dx(header, "BT~_A~_B~_T~_10/03/2026~_10/03/2026~_admin~_" & uid,
                                 lineHeader, "P1~_Part P1~_3~_1~_" & lineUid & "~_BT1:BT:0"), "BT", st.Dir).Trim())
        Assert.Equal("-3", st.Value("select sum(InStkQty) from ProdLcn where Part='P1' and CsgnArea='A'"))
    End Sub

    ''' <summary>
    ''' C2 is GST exempt. A receipt of 10 whose line has no ID and applies nothing is accepted,
    ''' since the result doesn't start with "!". It leaves an IE row whose TaxF is 10, so the whole
    ''' amount is GST-free.
    ''' </summary>
    <Fact>
    Public Sub CreditNoteOfAGstExemptCustomerKeepsItsGstFreeAmount()
        Dim st As New QuasaNoStore()
        st.Sql("update Customer set GSTExempt=true where CustCode='C2'")
        Assert.DoesNotMatch("^!", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_CustCode~_DueDate~_PbsDate~_Received~_Discount~_PmtType~_PBSUser~_BatchID",
            "CR~_C2~_10/03/2026~_10/03/2026~_10~_0~_1~_admin~_3", "ID~_Amount~_Apply~_UID", "~_10~_0~_0"), "CR", st.Dir))
        Assert.Equal("10", st.Value("select TaxF from Pbstrans where TrnType='IE'", "o"))
    End Sub

    ''' <summary>
    ''' Consignment is on, the debtors control is 1200-00, and area N has division 05, which matches
    ''' the account 1200-05. C1 is in area N, but the receipt is from C2, so the CR row's GLCode
    ''' stays empty instead of taking C1's division account.
    ''' </summary>
    <Fact>
    Public Sub ConsignmentReceiptTakesTheAreaOfItsOwnCustomer()
        Dim st As New QuasaNoStore()
        st.Sql("update Info set CsgnYN=true")
        st.Sql("update GLInfo set CustCtrl='1200-00'")
        st.Sql("insert into GLedger (GLCode, [Name]) values ('1200-05', 'Debtors North')")
        st.Sql("insert into CsgnArea (Area, GLDiv) values ('N', '05')")
        st.Sql("update Customer set MktCode='N' where CustCode='C1'")
        Assert.DoesNotMatch("^!", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_CustCode~_DueDate~_PbsDate~_Received~_Discount~_PmtType~_PBSUser~_BatchID",
            "CR~_C2~_10/03/2026~_10/03/2026~_30~_0~_1~_admin~_3", "ID~_Amount~_Apply~_UID", "~_0~_30~_0"), "CR", st.Dir))
        Assert.Equal("", st.Value("select GLCode from Pbstrans where TrnType='CR'", "o"))
    End Sub

    ''' <summary>
    ''' The return first takes 2 of P1, from 5 to 3.
    ''' </summary>
    <Fact>
    Public Sub ReturnEditedToAnotherPartGivesTheFirstPartItsStockBack()
        Dim st As New QuasaNoStore()
        GoodsIn(st)
        Assert.Equal("GIR1", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_SuppCode~_DueDate~_PbsDate~_RFCNo~_SubTotal~_SalesTax~_Total~_PBSUser~_BatchID~_AdjustStock",
            "RFC~_SUP1~_10/03/2026~_10/03/2026~_R1~_20~_2~_22~_admin~_2~_1",
            "Part~_Desc~_Supp~_Ord~_Nett~_PreTax~_SalesTax~_UID",
            "P1~_Part P1~_2~_2~_10~_20~_2~_0"), "RFC", st.Dir))
        Dim huid = st.Value("select UID from Pbstrans where ID='GIR1'", "o"), luid = st.Value("select UID from Stktrans where ID='GIR1'", "o")
        ' The return is recalled for editing (Recall E) under its header UID and its line UID, now
        ' as 2 of P2. P1 gets its 2 back, returning to 5, and P2 goes from 3 − 2 to 1.
        Assert.Equal("GIR1", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_SuppCode~_DueDate~_PbsDate~_RFCNo~_Recall~_UID~_SubTotal~_SalesTax~_Total~_PBSUser~_BatchID~_AdjustStock",
            "RFC~_SUP1~_10/03/2026~_10/03/2026~_1~_E~_" & huid & "~_20~_2~_22~_admin~_2~_1",
            "Part~_Desc~_Supp~_Ord~_Nett~_PreTax~_SalesTax~_UID",
            "P2~_Part P2~_2~_2~_10~_20~_2~_" & luid), "RFC", st.Dir))
        Assert.Equal("5", st.Value("select InStkQty from Product where Part='P1'"))
        Assert.Equal("1", st.Value("select InStkQty from Product where Part='P2'"))
    End Sub

    ''' <summary>
    ''' A JC posting of 2 P1 reserves 2.
    ''' </summary>
    <Fact>
    Public Sub JobCardLineEditedToAnotherQuantityReservesTheNewQuantity()
        Dim st As New QuasaNoStore()
        Assert.Equal("JC1", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_KitPart~_KitQty~_DueDate~_PbsDate~_PBSUser", "JC~_P3~_1~_10/03/2026~_10/03/2026~_admin",
            "Part~_Desc~_Qty~_UID", "P1~_Part P1~_2~_0"), "JC", st.Dir))
        Assert.Equal("2", st.Value("select JCOrdQty from Product where Part='P1'"))
        Dim luid = st.Value("select UID from Stktrans where ID='JC1' and Part='P1'", "o")
        ' Reposting with the line's UID and a quantity of 3 leaves 3 reserved, which replaces the
        ' 2 rather than adding to them (that would give 5). Both the header's and the line's UID
        ' fields carry the line's UID here.
        st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_KitPart~_KitQty~_DueDate~_PbsDate~_PBSUser~_UID", "JC~_P3~_1~_10/03/2026~_10/03/2026~_admin~_" & luid,
            "Part~_Desc~_Qty~_UID", "P1~_Part P1~_3~_" & luid), "JC", st.Dir)
        Assert.Equal("3", st.Value("select JCOrdQty from Product where Part='P1'"))
    End Sub

    ''' <summary>
    ''' Imported goods-in is posted to the ledger. The GIM total of 150 includes duty 20 and freight
    ''' 30 on an FOB of 100. The GI row owes 150 − 20 − 30 = 100, and the InvPmt row is 100 as well.
    ''' </summary>
    <Fact>
    Public Sub ImportedGoodsAreOwedWithoutTheirLandedCosts()
        Dim st As New QuasaNoStore()
        st.Sql("update PBSInfo set GLImportGI=true")
        st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_SuppCode~_DueDate~_PbsDate~_InvNo~_Reference~_Total~_Duty~_Freight~_FOBTotal~_PBSUser~_BatchID",
            "GIM~_SUP1~_10/03/2026~_10/03/2026~_INV7~_R7~_150~_20~_30~_100~_admin~_1",
            "Part~_Desc~_Supp~_Nett~_FOB~_UID", "P1~_Part P1~_10~_150~_100~_0"), "GIM", st.Dir)
        Assert.Equal("100", st.Value("select Unpaid from Pbstrans where TrnType='GI'", "o"))
        Assert.Equal("100", st.Value("select Amount from InvPmt"))
    End Sub

    ''' <summary>
    ''' Two journals of 50 are waiting. Posting with no ID and "1" as the last argument moves only
    ''' one of them to GLC, and the answer "Success:PostAgain" comes back while the other is still
    ''' waiting.
    ''' </summary>
    <Fact>
    Public Sub GLPostWithABatchOfOnePostsOneRow()
        Dim st As New QuasaNoStore()
        st.Sql("update GLInfo set GLDate=#10/Mar/2026#, SalesCtrl='4000', CustCtrl='1100'")
        st.Sql("insert into GLType (GLType, Debit, BS) values ('INC', false, false)")
        st.Sql("insert into GLType (GLType, Debit, BS) values ('CA', true, true)")
        st.Sql("insert into GLedger (GLCode, [Name], Type) values ('4000', 'Sales', 'INC')")
        st.Sql("insert into GLedger (GLCode, [Name], Type) values ('1100', 'Debtors', 'CA')")
        For Each id In {"JN1", "JN2"}
            st.Sql("insert into Pbstrans (ID, TrnType, GLStatus, DueDate, [Date], Total) values ('" & id & "', 'JN', 'PBS', #10/Mar/2026#, #10/Mar/2026#, 50)", "o")
        Next
        Assert.Equal("Success:PostAgain", st.F("updateglpost", st.Dir, "", "1"))
        Assert.Equal("1", st.Value("select count(*) from Pbstrans where GLStatus='GLC'", "o"))
    End Sub

    ''' <summary>
    ''' The same batch size is used on cash basis with two receipts of 110, and CR2 is still PBS
    ''' after the first run.
    ''' </summary>
    <Fact>
    Public Sub CashBasisBatchLeavesUnreachedReceiptsToPost()
        Dim st As New QuasaNoStore()
        st.Sql("update PBSInfo set GLCashBasis=true, TaxRateG=10")
        st.Sql("update GLInfo set GLDate=#10/Mar/2026#, SalesCtrl='4000', BankCtrl5='1000', GSTPayableCtrl='2200'")
        st.Sql("insert into GLType (GLType, Debit, BS) values ('INC', false, false)")
        st.Sql("insert into GLType (GLType, Debit, BS) values ('CA', true, true)")
        st.Sql("insert into GLedger (GLCode, [Name], Type) values ('4000', 'Sales', 'INC')")
        st.Sql("insert into GLedger (GLCode, [Name], Type) values ('1000', 'Bank', 'CA')")
        st.Sql("insert into GLedger (GLCode, [Name], Type) values ('2200', 'GST', 'CA')")
        For Each id In {"CR1", "CR2"}
            st.Sql("insert into Pbstrans (ID, TrnType, GLStatus, CustCode, DueDate, [Date], Received, PmtMethod, EnteredFrom, Reference) values ('" & id & "', 'CR', 'PBS', 'C1', #10/Mar/2026#, #10/Mar/2026#, 110, '1', 'CR', 'Receipt')", "o")
        Next
        Assert.Equal("Success:PostAgain", st.F("updateglpost", st.Dir, "", "1"))
        Assert.Equal("PBS", st.Value("select GLStatus from Pbstrans where ID='CR2'", "o"))
    End Sub

    ''' <summary>
    ''' Cash basis at a 10 percent rate, but C2 is exempt. The 110 received is credited to sales
    ''' 4000 in full, and GST payable 2200 gets 0.
    ''' </summary>
    <Fact>
    Public Sub CashBasisReceiptFromGstExemptCustomerHasNoGst()
        Dim st As New QuasaNoStore()
        st.Sql("update PBSInfo set GLCashBasis=true, TaxRateG=10")
        st.Sql("update Customer set GSTExempt=true where CustCode='C2'")
        st.Sql("update GLInfo set GLDate=#10/Mar/2026#, SalesCtrl='4000', BankCtrl5='1000', GSTPayableCtrl='2200'")
        st.Sql("insert into GLType (GLType, Debit, BS) values ('INC', false, false)")
        st.Sql("insert into GLType (GLType, Debit, BS) values ('CA', true, true)")
        st.Sql("insert into GLedger (GLCode, [Name], Type) values ('4000', 'Sales', 'INC')")
        st.Sql("insert into GLedger (GLCode, [Name], Type) values ('1000', 'Bank', 'CA')")
        st.Sql("insert into GLedger (GLCode, [Name], Type) values ('2200', 'GST', 'CA')")
        st.Sql("insert into Pbstrans (ID, TrnType, GLStatus, CustCode, DueDate, [Date], Received, PmtMethod, EnteredFrom, Reference) values ('CR1', 'CR', 'PBS', 'C2', #10/Mar/2026#, #10/Mar/2026#, 110, '1', 'CR', 'Receipt')", "o")
        Assert.Equal("Success", st.F("updateglpost", st.Dir, "CR1"))
        Assert.Equal("110", st.Value("select Credit from GLTrn where GLCode='4000'"))
        Assert.Equal("0", st.Value("select Credit from GLTrn where GLCode='2200'"))
    End Sub

    ''' <summary>
    ''' Invoice of 110 with GST 10 and agent cost 20: sales 4000 is credited 110 − 10 − 20 = 80. The
    ''' ledger graph's Jnl for 4000 shows the same 80.
    ''' </summary>
    <Fact>
    Public Sub InvoiceSalesGraphMatchesTheSalesCredit()
        Dim st As New QuasaNoStore()
        st.Sql("update GLInfo set GLDate=#10/Mar/2026#, SalesCtrl='4000', CustCtrl='1100', GSTPayableCtrl='2200', LabourCtrl='4100'")
        st.Sql("insert into GLType (GLType, Debit, BS) values ('INC', false, false)")
        st.Sql("insert into GLType (GLType, Debit, BS) values ('CA', true, true)")
        st.Sql("insert into GLedger (GLCode, [Name], Type) values ('4000', 'Sales', 'INC')")
        st.Sql("insert into GLedger (GLCode, [Name], Type) values ('4100', 'Labour', 'INC')")
        st.Sql("insert into GLedger (GLCode, [Name], Type) values ('1100', 'Debtors', 'CA')")
        st.Sql("insert into GLedger (GLCode, [Name], Type) values ('2200', 'GST', 'CA')")
        st.Sql("insert into Pbstrans (ID, TrnType, GLStatus, CustCode, DueDate, [Date], Total, GST, AgentCost, EnteredFrom) values ('IE1', 'IE', 'PBS', 'C1', #10/Mar/2026#, #10/Mar/2026#, 110, 10, 20, 'IE')", "o")
        Assert.Equal("Success", st.F("updateglpost", st.Dir, "IE1"))
        Assert.Equal("80", st.Value("select Credit from GLTrn where GLCode='4000'"))
        Assert.Equal("80", st.Value("select Jnl from GLGrph where GLCode='4000'"))
    End Sub

    ''' <summary>
    ''' The month already holds a sales credit of 50, both in GLTrn and in the graph. Reposting from
    ''' the month before through this one leaves its Jnl at 50, so the existing amount isn't counted
    ''' again (which would give 100).
    ''' </summary>
    <Fact>
    Public Sub SalesRepostOverTwoMonthsCountsTheSecondMonthOnce()
        Dim st As New QuasaNoStore()
        st.Sql("update GLInfo set GLDate=#10/Mar/2026#")
        st.Sql("insert into GLType (GLType, Debit, BS) values ('INC', false, false)")
        st.Sql("insert into GLedger (GLCode, [Name], Type) values ('4000', 'Sales', 'INC')")
        st.Sql("insert into GLTrn (ID, GLCode, TrnType, DueDate, Credit, GLStatus) values ('GJJ100326', '4000', 'GJ', #10/Mar/2026#, 50, 'GLC')")
        st.Sql("insert into GLGrph (GLCode, [Month], [Year], Jnl, Nett) values ('4000', 3, 2026, 50, 50)")
        Assert.Equal("Success", st.F("glreposttrading", st.Dir, "01/Feb/2026", "31/Mar/2026"))
        Assert.Equal("50", st.Value("select Jnl from GLGrph where GLCode='4000' and [Month]=3"))
    End Sub

    ''' <summary>
    ''' A GST line of 10 on 2200 that has already been exported sits beside invoice IE1 with GST 10.
    ''' After the repost there is exactly one unexported credit of 10 on 2200, beside the exported
    ''' one.
    ''' </summary>
    <Fact>
    Public Sub SalesRepostCreditsGstBesideAnExportedGstLine()
        Dim st As New QuasaNoStore()
        st.Sql("update GLInfo set GLDate=#10/Mar/2026#, SalesCtrl='4000', CustCtrl='1100', GSTPayableCtrl='2200'")
        st.Sql("insert into GLType (GLType, Debit, BS) values ('INC', false, false)")
        st.Sql("insert into GLType (GLType, Debit, BS) values ('CA', true, true)")
        st.Sql("insert into GLedger (GLCode, [Name], Type) values ('4000', 'Sales', 'INC')")
        st.Sql("insert into GLedger (GLCode, [Name], Type) values ('1100', 'Debtors', 'CA')")
        st.Sql("insert into GLedger (GLCode, [Name], Type) values ('2200', 'GST', 'CA')")
        st.Sql("insert into GLTrn (ID, GLCode, TrnType, DueDate, Credit, GLStatus, Reference, Exported) values ('GJI100326', '2200', 'GJ', #10/Mar/2026#, 10, 'GLC', 'Daily Sales', true)")
        st.Sql("insert into Pbstrans (ID, TrnType, GLStatus, CustCode, DueDate, [Date], Total, GST) values ('IE1', 'IE', 'GLC', 'C1', #10/Mar/2026#, #10/Mar/2026#, 110, 10)", "o")
        Assert.Equal("Success", st.F("glreposttrading", st.Dir, "01/Mar/2026", "31/Mar/2026"))
        Assert.Equal("1", st.Value("select count(*) from GLTrn where GLCode='2200' and Exported=false and Credit=10"))
    End Sub

    ''' <summary>
    ''' Two sales credits to 4000 in one month, 30 on the 5th and 50 on the 20th. The graph row
    ''' holds their sum, 30 + 50 = 80.
    ''' </summary>
    Private Shared Sub TwoMarchSalesLines(st As QuasaNoStore)
        st.Sql("update GLInfo set GLDate=#10/Mar/2026#")
        st.Sql("insert into GLType (GLType, Debit, BS) values ('INC', false, false)")
        st.Sql("insert into GLedger (GLCode, [Name], Type) values ('4000', 'Sales', 'INC')")
        st.Sql("insert into GLTrn (ID, GLCode, TrnType, DueDate, Credit, GLStatus) values ('GJJ050326', '4000', 'GJ', #05/Mar/2026#, 30, 'GLC')")
        st.Sql("insert into GLTrn (ID, GLCode, TrnType, DueDate, Credit, GLStatus) values ('GJJ200326', '4000', 'GJ', #20/Mar/2026#, 50, 'GLC')")
        st.Sql("insert into GLGrph (GLCode, [Month], [Year], Jnl, Nett) values ('4000', 3, 2026, 80, 80)")
    End Sub

    ''' <summary>
    ''' Rebuilding from the 15th to the month's end has to keep the 30 from the 5th, so the month
    ''' stays at 80 rather than 50.
    ''' </summary>
    <Fact>
    Public Sub LedgerRebuildFromMidMonthKeepsTheMonthsEarlierLines()
        Dim st As New QuasaNoStore()
        TwoMarchSalesLines(st)
        Assert.Equal("Success", st.F("glrebuild", st.Dir, "15/Mar/2026", "false", "31/Mar/2026"))
        Assert.Equal("80", st.Value("select Jnl from GLGrph where GLCode='4000' and [Month]=3"))
    End Sub

    ''' <summary>
    ''' The same rebuild with no end date also gives 80, so the 50 after the 15th is counted once,
    ''' not added on top (130).
    ''' </summary>
    <Fact>
    Public Sub LedgerRebuildFromMidMonthWithNoEndCountsTheMonthOnce()
        Dim st As New QuasaNoStore()
        TwoMarchSalesLines(st)
        Assert.Equal("Success", st.F("glrebuild", st.Dir, "15/Mar/2026"))
        Assert.Equal("80", st.Value("select Jnl from GLGrph where GLCode='4000' and [Month]=3"))
    End Sub

    ''' <summary>
    ''' The day's sales line for 4000 is in batch 5 and not exported, while GLInfo's BatchNo is 7.
    ''' Posting journal JN1 of 20 keeps that line in batch 5, and JN1's GLBatch is 5 too, not 7.
    ''' </summary>
    <Fact>
    Public Sub JournalAddedToTheDaysLineKeepsTheLinesBatch()
        Dim st As New QuasaNoStore()
        st.Sql("update GLInfo set GLDate=#10/Mar/2026#, SalesCtrl='4000', CustCtrl='1100', BatchNo=7")
        st.Sql("insert into GLType (GLType, Debit, BS) values ('INC', false, false)")
        st.Sql("insert into GLType (GLType, Debit, BS) values ('CA', true, true)")
        st.Sql("insert into GLedger (GLCode, [Name], Type) values ('4000', 'Sales', 'INC')")
        st.Sql("insert into GLedger (GLCode, [Name], Type) values ('1100', 'Debtors', 'CA')")
        st.Sql("insert into GLTrn (ID, GLCode, TrnType, DueDate, Credit, GLStatus, Batch, Exported) values ('GJJ100326', '4000', 'GJ', #10/Mar/2026#, 50, 'GLC', 5, false)")
        st.Sql("insert into Pbstrans (ID, TrnType, GLStatus, DueDate, [Date], Total) values ('JN1', 'JN', 'PBS', #10/Mar/2026#, #10/Mar/2026#, 20)", "o")
        Assert.Equal("Success", st.F("updateglpost", st.Dir, "JN1"))
        Assert.Equal("5", st.Value("select Batch from GLTrn where GLCode='4000'"))
        Assert.Equal("5", st.Value("select GLBatch from Pbstrans where ID='JN1'", "o"))
    End Sub

    ''' <summary>
    ''' A daily non-stock cost line already credits 5100 with 20. After the repost for IE1 (NSCOGS
    ''' 20), 5100 still shows one credit of 20, not 40.
    ''' </summary>
    <Fact>
    Public Sub SalesRepostCountsTheNonStockCostOnce()
        Dim st As New QuasaNoStore()
        st.Sql("update GLInfo set GLDate=#10/Mar/2026#, SalesCtrl='4000', CustCtrl='1100', NSCOGSCtrl='5100', StockVarCtrl='5200'")
        st.Sql("insert into GLType (GLType, Debit, BS) values ('INC', false, false)")
        st.Sql("insert into GLType (GLType, Debit, BS) values ('CA', true, true)")
        For Each c In {"4000", "1100", "5100", "5200"}
            st.Sql("insert into GLedger (GLCode, [Name], Type) values ('" & c & "', 'Account " & c & "', '" & If(c = "4000", "INC", "CA") & "')")
        Next
        st.Sql("insert into GLTrn (ID, GLCode, TrnType, DueDate, Credit, GLStatus, Reference) values ('GJN100326', '5100', 'GJ', #10/Mar/2026#, 20, 'GLC', 'Daily NSCOGS')")
        st.Sql("insert into Pbstrans (ID, TrnType, GLStatus, CustCode, DueDate, [Date], Total, COGS, NSCOGS) values ('IE1', 'IE', 'GLC', 'C1', #10/Mar/2026#, #10/Mar/2026#, 110, 20, 20)", "o")
        Assert.Equal("Success", st.F("glreposttrading", st.Dir, "01/Mar/2026", "31/Mar/2026"))
        Assert.Equal("20", st.Value("select Credit from GLTrn where GLCode='5100'"))
    End Sub

    ''' <summary>
    ''' IE1 of 110 has 50 in prior payments, and GLInfo names only the sales and debtors controls.
    ''' Debtors 1100 is debited the full 110.
    ''' </summary>
    <Fact>
    Public Sub InvoiceWithPriorPaymentsAndNoDepositAccountDebitsTheCustomer()
        Dim st As New QuasaNoStore()
        st.Sql("update GLInfo set GLDate=#10/Mar/2026#, SalesCtrl='4000', CustCtrl='1100'")
        st.Sql("insert into GLType (GLType, Debit, BS) values ('INC', false, false)")
        st.Sql("insert into GLType (GLType, Debit, BS) values ('CA', true, true)")
        st.Sql("insert into GLedger (GLCode, [Name], Type) values ('4000', 'Sales', 'INC')")
        st.Sql("insert into GLedger (GLCode, [Name], Type) values ('1100', 'Debtors', 'CA')")
        st.Sql("insert into Pbstrans (ID, TrnType, GLStatus, CustCode, DueDate, [Date], Total, PriorPayments, EnteredFrom) values ('IE1', 'IE', 'PBS', 'C1', #10/Mar/2026#, #10/Mar/2026#, 110, 50, 'IE')", "o")
        Assert.Equal("Success", st.F("updateglpost", st.Dir, "IE1"))
        Assert.Equal("110", st.Value("select Debit from GLTrn where GLCode='1100'"))
    End Sub

    <Fact>
    Public Sub WorkshopInvoiceReplayedBehindTheCounterKeepsItsNumberAndTheCounter()
        Dim st As New QuasaNoStore(), backup As New QuasaNoStore()
        st.Sql("insert into Vehicle (Rego, Billto) values ('C1', 'C1')")
        backup.Sql("insert into Vehicle (Rego, Billto) values ('C1', 'C1')")
        Assert.Equal("IE1", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_CustCode~_BillTo~_DueDate~_PbsDate~_SubTotal~_SalesTax~_Total~_PbsUser~_BatchID~_InvType",
            "WT~_C1~_C1~_10/03/2026~_10/03/2026~_40~_4~_44~_admin~_8~_I",
            "Part~_Desc~_Supp~_Ord~_Nett~_Price~_UnitCost~_TaxCode~_PartsLabour~_UID",
            "P2~_Part P2~_2~_2~_40~_20~_10~_G~_P~_0"), "WT", st.Dir))
        ' The backup's invoice counter is set to 5 before the replay. Afterwards the replayed
        ' invoice keeps its ID IE1 in the backup, and the counter is still 5.
        backup.Sql("update Info set InvoiceNo=5")
        Assert.Equal("Success: 1", st.F("appendpbspostdata", "", st.Dir, backup.Dir, "100"))
        Assert.StartsWith("Processed: 1:Errors: 0", backup.F("processpbspost", backup.Dir, "100"))
        Assert.Equal("5", backup.Value("select InvoiceNo from Info"))
        Assert.Equal("1", backup.Value("select count(*) from Pbstrans where ID='IE1'", "o"))
    End Sub

    ''' <summary>
    ''' The same SC record is built once and posted twice.
    ''' </summary>
    <Fact>
    Public Sub ConsignmentReceiptSentTwiceIsPostedOnce()
        Dim st As New QuasaNoStore()
        Dim dx = QuasaNoStore.Dx(
            "TransactionType~_SuppCode~_DueDate~_PbsDate~_InvNo~_SubTotal~_SalesTax~_Total~_PBSUser~_BatchID",
            "SC~_SUP1~_10/03/2026~_10/03/2026~_INV9~_10~_1~_11~_admin~_14",
            "Part~_Desc~_Supp~_Ord~_Nett~_PreTax~_SalesTax~_UID", "P1~_Part P1~_1~_1~_10~_10~_1~_0")
        Assert.Equal("SC1", st.F("updatetransactiondx", dx, "SC", st.Dir))
        ' The second posting answers with text beginning "!Duplicate", and P1 stays at 1, so
        ' nothing was added twice.
        Assert.StartsWith("!Duplicate", st.F("updatetransactiondx", dx, "SC", st.Dir))
        Assert.Equal("1", st.Value("select InStkQty from Product where Part='P1'"))
    End Sub

    ''' <summary>
    ''' Current-cost updates are limited to the preferred supplier, and P1's preferred supplier is
    ''' SUP2. A receipt from SUP1 at 12 with UpdateCurrentCost 1 leaves CurrCost at 10.
    ''' </summary>
    <Fact>
    Public Sub ConsignmentReceiptFromAnotherSupplierKeepsThePreferredSuppliersCost()
        Dim st As New QuasaNoStore()
        st.Sql("update BusInfo set CurrCostOnlyPrefSupp=true")
        st.Sql("update Product set PrefSupp='SUP2' where Part='P1'")
        Assert.Equal("SC1", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_SuppCode~_DueDate~_PbsDate~_InvNo~_SubTotal~_SalesTax~_Total~_PBSUser~_BatchID~_UpdateCurrentCost",
            "SC~_SUP1~_10/03/2026~_10/03/2026~_INV9~_12~_1~_13~_admin~_14~_1",
            "Part~_Desc~_Supp~_Ord~_Nett~_PreTax~_SalesTax~_UID", "P1~_Part P1~_1~_1~_12~_12~_1~_0"), "SC", st.Dir))
        Assert.Equal("10", st.Value("select CurrCost from Product where Part='P1'"))
    End Sub

    ''' <summary>
    ''' Job line JC5 wants 2 of P2. The supplier order's line names JC5 as its Reference, and JC5's
    ''' status becomes O*.
    ''' </summary>
    <Fact>
    Public Sub SupplierOrderForAJobCardLineMarksTheJobLineOrdered()
        Dim st As New QuasaNoStore()
        st.Sql("insert into Stktrans (ID, TrnType, Part, Ord) values ('JC5', 'JC', 'P2', 2)", "o")
        Assert.Equal("SO1", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_SuppCode~_DueDate~_PbsDate~_SubTotal~_SalesTax~_Total~_PBSUser~_BatchID",
            "SO~_SUP1~_10/03/2026~_10/03/2026~_40~_4~_44~_admin~_12",
            "Part~_Desc~_Supp~_Ord~_Nett~_Reference~_UID", "P2~_Part P2~_2~_2~_40~_JC5~_0"), "SO", st.Dir))
        Assert.Equal("O*", st.Value("select Status from Stktrans where ID='JC5'", "o"))
    End Sub

    ''' <summary>
    ''' Vehicle C1 is billed to C2. The 44 counts in C1's year-to-date sales, while C2's balance
    ''' carries the 44 owing.
    ''' </summary>
    <Fact>
    Public Sub WorkshopSalesCountForTheCustomerAndTheBalanceForTheBillTo()
        Dim st As New QuasaNoStore()
        st.Sql("insert into Vehicle (Rego, Billto) values ('C1', 'C2')")
        Assert.DoesNotMatch("^!", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_CustCode~_BillTo~_DueDate~_PbsDate~_SubTotal~_SalesTax~_Total~_PbsUser~_BatchID~_InvType",
            "WT~_C1~_C2~_10/03/2026~_10/03/2026~_44~_0~_44~_admin~_8~_I",
            "Part~_Desc~_Supp~_Ord~_Nett~_Price~_UnitCost~_TaxCode~_PartsLabour~_UID",
            "P2~_Part P2~_2~_2~_44~_22~_10~_G~_P~_0"), "WT", st.Dir))
        Assert.Equal("44", st.Value("select SalValYtd from Customer where CustCode='C1'"))
        Assert.Equal("44", st.Value("select Total from Customer where CustCode='C2'"))
    End Sub

    ''' <summary>
    ''' A workshop credit (InvType C) of 2 labour hours by mechanic M1 takes both Hours and
    ''' TotalHoursCharged for M1 to −2.
    ''' </summary>
    <Fact>
    Public Sub WorkshopCreditTakesTheHoursChargedOffTheMechanic()
        Dim st As New QuasaNoStore()
        st.Sql("insert into Vehicle (Rego, Billto) values ('C1', 'C1')")
        Assert.DoesNotMatch("^!", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_CustCode~_BillTo~_DueDate~_PbsDate~_SubTotal~_Labour~_SalesTax~_Total~_PbsUser~_BatchID~_InvType~_MechCode1~_MechHours1",
            "WT~_C1~_C1~_10/03/2026~_10/03/2026~_0~_50~_0~_50~_admin~_8~_C~_M1~_2",
            "Part~_Desc~_Supp~_Ord~_Nett~_Price~_UnitCost~_TaxCode~_PartsLabour~_UID",
            "LAB~_Labour~_2~_2~_50~_25~_0~_G~_L~_0"), "WT", st.Dir))
        Assert.Equal("-2", st.Value("select Hours from MechPerf where Code='M1'"))
        Assert.Equal("-2", st.Value("select TotalHoursCharged from MechPerf where Code='M1'"))
    End Sub

    ''' <summary>
    ''' P2 starts at 5. The workshop invoice of 2 leaves 3 in stock, and LocalQty reads 3 as well.
    ''' </summary>
    <Fact>
    Public Sub WorkshopInvoiceLeavesTheLocalQuantityOfWhatIsLeft()
        Dim st As New QuasaNoStore()
        st.Sql("insert into Vehicle (Rego, Billto) values ('C1', 'C1')")
        st.Sql("update Product set InStkQty=5 where Part='P2'")
        Assert.DoesNotMatch("^!", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_CustCode~_BillTo~_DueDate~_PbsDate~_SubTotal~_SalesTax~_Total~_PbsUser~_BatchID~_InvType",
            "WT~_C1~_C1~_10/03/2026~_10/03/2026~_44~_0~_44~_admin~_8~_I",
            "Part~_Desc~_Supp~_Ord~_Nett~_Price~_UnitCost~_TaxCode~_PartsLabour~_UID",
            "P2~_Part P2~_2~_2~_44~_22~_10~_G~_P~_0"), "WT", st.Dir))
        Assert.Equal("3", st.Value("select InStkQty from Product where Part='P2'"))
        Assert.Equal("3", st.Value("select LocalQty from Product where Part='P2'"))
    End Sub

    ''' <summary>
    ''' The receipt's due date falls in the month before its posting date, and it is flagged
    ''' PriorPeriodCR. With the store as set up, the result begins with CR1 and contains no
    ''' PriorPeriodCR.
    ''' </summary>
    <Fact>
    Public Sub LastMonthsReceiptIsNotPostedBackWhenPriorTransactionsAreOff()
        Dim st As New QuasaNoStore()
        Dim cr As String = st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_CustCode~_DueDate~_PbsDate~_Received~_Discount~_PmtType~_PBSUser~_BatchID~_PriorPeriodCR",
            "CR~_C2~_20/02/2026~_10/03/2026~_10~_0~_1~_admin~_3~_true", "ID~_Amount~_Apply~_UID", "~_10~_0~_0"), "CR", st.Dir)
        Assert.StartsWith("CR1", cr)
        Assert.DoesNotContain("PriorPeriodCR", cr)
    End Sub

    ''' <summary>
    ''' Consignment is on with MAIN as the warehouse, and the first post places 2 P1 on order.
    ''' </summary>
    <Fact>
    Public Sub ConsignmentBackorderRepostAddsTheMissingAreaRow()
        Dim st As New QuasaNoStore()
        st.Sql("update Info set CsgnYN=true, CsgnWH='MAIN'")
        Dim co = Function(slip As String, uid As String) st.F("updatecustomerorderdx", QuasaNoStore.Dx(
            "UID~_CustCode~_BillTo~_DelName~_DelAd1~_DelAd2~_DelAd3~_PackSlip~_OrderNo~_DueDate~_Reference~_SalesMan~_Courier~_ConNote~_Cartons~_Weight~_Message~_Freight~_Area~_Status~_UserID~_Paid~_Tendered~_Change~_InvoicedBy~_PackedBy~_CheckedBy~_CashDiscRate~_CashDiscAmount~_CommRate~_CommAmount~_PayDays~_PayDate~_DeptCode~_GLCode",
            "0~_C1~_C1~_~_~_~_~_" & slip & "~_ORD1~_10/03/2026~_~_~_~_~_~_~_~_0~_~_Final~_admin~_0~_0~_0~_~_~_~_~_~_~_~_~_~_~_",
            "RecordCount~_Part~_RefPart~_Description~_Status~_Ord~_Supp~_RefPrice~_Disc~_Price~_Total~_UID",
            "1~_P1~_~_Part P1~_ORD~_2~_2~_20~_~_20~_40~_" & uid), st.Dir)
        Dim slipNo As String = co("", "0")
        ' Every ProdCsgn row is deleted, so the repost below under the same slip and line UID has
        ' no row for P1 in MAIN and must add one.
        st.Sql("delete from ProdCsgn")
        Assert.Equal(slipNo, co(slipNo, st.Value("select UID from Stktrans where ID='CO" & slipNo & "'", "o")))
        Assert.Equal("1", st.Value("select count(*) from ProdCsgn where Part='P1' and Area='MAIN'"))
    End Sub

    ''' <summary>
    ''' P2 is on customer order in both MAIN and VAN. CO5's P1 line came from VAN, and its P2 line
    ''' names no area.
    ''' </summary>
    <Fact>
    Public Sub InvoiceDroppingOrderLinesTakesALineWithoutAnAreaOffTheInvoicesArea()
        Dim st As New QuasaNoStore()
        st.Sql("update Info set CsgnYN=true")
        st.Sql("insert into CsgnArea (Area) values ('MAIN')")
        st.Sql("insert into ProdCsgn (Part, Area, CustOrdQty) values ('P2', 'MAIN', 1)")
        st.Sql("insert into ProdCsgn (Part, Area, CustOrdQty) values ('P2', 'VAN', 1)")
        st.Sql("insert into Stktrans (ID, TrnType, Reference, Part, Ord, Price, FromArea) values ('CO5', 'CO', 'C1', 'P1', 1, 20, 'VAN')", "o")
        st.Sql("insert into Stktrans (ID, TrnType, Reference, Part, Ord, Price) values ('CO5', 'CO', 'C1', 'P2', 1, 20)", "o")
        ' The two CO5 line UIDs are joined with a comma and sent as DeletedRows on an invoice for
        ' P3 in MAIN. P2's order in MAIN drops to 0 while VAN keeps its 1, so a line without an
        ' area is taken off the invoice's own area.
        Dim deleted As String = st.Value("select UID from Stktrans where Part='P1'", "o") & "," & st.Value("select UID from Stktrans where Part='P2'", "o")
        Assert.Equal("IE1", st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_CustCode~_BillTo~_DueDate~_PbsDate~_PackSlip~_SubTotal~_SalesTax~_Total~_PbsUser~_BatchID~_InvType~_Paymethod~_InvPaid~_AdjustStock~_CsgnList~_DeletedRows",
            "IE~_C1~_C1~_10/03/2026~_10/03/2026~_A100~_40~_4~_44~_admin~_7~_I~_0~_0~_1~_MAIN~_" & deleted,
            "Part~_Desc~_Supp~_Ord~_Nett~_Price~_UnitCost~_TaxCode~_UID",
            "P3~_Part P3~_2~_2~_40~_20~_10~_G~_0"), "IE", st.Dir))
        Assert.Equal("0", st.Value("select CustOrdQty from ProdCsgn where Part='P2' and Area='MAIN'"))
        Assert.Equal("1", st.Value("select CustOrdQty from ProdCsgn where Part='P2' and Area='VAN'"))
    End Sub

End Class
