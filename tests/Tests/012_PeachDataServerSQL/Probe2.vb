Public Class SqlProbe2
    <Fact>
    Public Sub Probe()
        Dim out As New System.Text.StringBuilder
        Dim gi = QuasaNoStore.Dx(
            "TransactionType~_SuppCode~_DueDate~_PbsDate~_InvNo~_SubTotal~_SalesTax~_Total~_PBSUser~_BatchID",
            "GI~_SUP1~_10/03/2026~_10/03/2026~_INV100~_100~_10~_110~_admin~_1",
            "Part~_Desc~_Supp~_Ord~_Nett~_PreTax~_SalesTax~_Price1~_UID",
            "P1~_Part P1~_5~_5~_10~_50~_5~_20~_0", "P2~_Part P2~_3~_3~_10~_30~_3~_20~_0")
        For Each patch In {False, True}
            Dim st As New SqlEditionStore()
            If patch Then Process.Start("sqlite3", st.Dir & "/pbs.mdb ""ALTER TABLE Info DROP COLUMN Activated999; ALTER TABLE Info DROP COLUMN PBSCustCode; ALTER TABLE BusInfo ADD COLUMN IECOZero YESNO DEFAULT 0;""").WaitForExit()
            out.AppendLine(patch & " 011: " & st.F("updatetransactiondx", gi, "GI", st.Dir))
            Dim st2 As New SqlEditionStore()
            If patch Then Process.Start("sqlite3", st2.Dir & "/pbs.mdb ""ALTER TABLE Info DROP COLUMN Activated999; ALTER TABLE Info DROP COLUMN PBSCustCode; ALTER TABLE BusInfo ADD COLUMN IECOZero YESNO DEFAULT 0;""").WaitForExit()
            out.AppendLine(patch & " 012: " & st2.S("updatetransactiondx", gi, "GI", st2.Dir))
        Next
        IO.File.WriteAllText("/tmp/probe12b.txt", out.ToString())
    End Sub
End Class
