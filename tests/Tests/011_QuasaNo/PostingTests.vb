' Posting jobs of 011 (getFunction "updatetransactiondx", as 013 forwards them), and the posting log.
Public Class QuasaNoPostingTests

    Private Shared Function GoodsIn(st As QuasaNoStore) As String
        Return st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_SuppCode~_DueDate~_PbsDate~_InvNo~_SubTotal~_SalesTax~_Total~_PBSUser~_BatchID",
            "GI~_SUP1~_10/03/2026~_10/03/2026~_INV100~_100~_10~_110~_admin~_1",
            "Part~_Desc~_Supp~_Ord~_Nett~_PreTax~_SalesTax~_Price1~_UID",
            "P1~_Part P1~_5~_5~_10~_50~_5~_20~_0", "P2~_Part P2~_3~_3~_10~_30~_3~_20~_0"), "GI", st.Dir)
    End Function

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

    <Fact>
    Public Sub InvoiceTakesStockAndChargesTheCustomer()
        Dim st As New QuasaNoStore()
        GoodsIn(st)
        Dim r = st.F("updatetransactiondx", QuasaNoStore.Dx(
            "TransactionType~_CustCode~_DueDate~_PbsDate~_PackSlip~_SubTotal~_SalesTax~_Total~_PbsUser~_BatchID~_InvType~_Paymethod~_InvPaid~_AdjustStock",
            "IE~_C1~_10/03/2026~_10/03/2026~_A100~_40~_4~_44~_admin~_7~_I~_0~_0~_1",
            "Part~_Desc~_Supp~_Ord~_Nett~_Price~_UnitCost~_TaxCode~_UID",
            "P1~_Part P1~_2~_2~_40~_20~_10~_G~_0"), "IE", st.Dir)
        Assert.Equal("IE1", r)
        Assert.Equal("3", st.Value("select InStkQty from Product where Part='P1'"))
        Assert.Equal("44", st.Value("select Total from Customer where CustCode='C1'"))
        Assert.Equal("40", st.Value("select SalesVal from CustGrph where CustCode='C1'"))
    End Sub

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

    <Fact>
    Public Sub PostingLogIsAppendedElsewhereAndReplayed()
        Dim st As New QuasaNoStore(), backup As New QuasaNoStore()
        GoodsIn(st)
        Assert.Equal("Success: 1", st.F("appendpbspostdata", "", st.Dir, backup.Dir, "100"))
        Assert.StartsWith("Processed: 1:Errors: 0", backup.F("processpbspost", backup.Dir, "100"))
        Assert.Equal("5", backup.Value("select InStkQty from Product where Part='P1'"))
    End Sub

End Class
