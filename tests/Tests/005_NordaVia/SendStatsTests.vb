' 005: the sales upload started from its SendStats form, against the sync server stand-in on the web host.
Public Class SendStatsTests
    <Fact>
    Public Sub SendStats_UploadsProductAndSummarySales_ThenNothingNew()
        WebHost.EnsureStarted()
        Dim store As String = StoreData.NewStore()
        StoreData.AddSale(store, "IE100", "10/Mar/2024", 1, "T1", 120, 45, 2, 50)
        StoreData.AddSale(store, "IE101", "11/Mar/2024", 2, "CASH", 30, 10, 1, 25)
        ' The five settings are the program's (NordaVia.exe.config's applicationSettings), read on Shown.
        NordaVia.My.MySettings.Default("ServerIP") = WebHost.Address
        NordaVia.My.MySettings.Default("StoreCode") = "S1"
        NordaVia.My.MySettings.Default("StoreName") = "Store One"
        NordaVia.My.MySettings.Default("DBLocation") = store
        NordaVia.My.MySettings.Default("ServerLocation") = store
        Run()

        Dim detail = StoreData.Rows(store & "/BradeZaStats.mdb", "SELECT Part, Qty, PreTaxPrice, CustomerGroup FROM DetailTrans ORDER BY BatchNo")
        Assert.Equal(2, detail.Count)
        Assert.Equal("2", CStr(detail(0)(3)))
        Dim summary = StoreData.Rows(store & "/BradeZaStats.mdb", "SELECT PaymentType, Sales, COGS FROM SummaryTrans ORDER BY BatchNo")
        Assert.Equal({"Trade", "Retail"}, summary.Select(Function(r) CStr(r(0))).ToArray)
        Assert.Equal(75.0, CDbl(summary(0)(2)))

        ' A second run of the program starts with no batch range of its own.
        NordaVia.Share.firstPbstransBatchNo = 0 : NordaVia.Share.lastPbstransBatchNo = 0
        Assert.Contains("Nothing to send", Run())
        Assert.Equal(2, StoreData.Rows(store & "/BradeZaStats.mdb", "SELECT UID FROM DetailTrans").Count)
    End Sub

    Private Function Run() As String
        Dim f As NordaVia.SendStats = NordaVia.My.MyProject.Forms.SendStats
        f.Show() : Application.DoEvents()
        Dim text As String = f.txtStatus.Text
        f.Close()
        Return text
    End Function
End Class
