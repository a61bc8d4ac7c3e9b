Public Class SqlProbe
    <Fact>
    Public Sub Probe()
        Dim st As New SqlEditionStore()
        Dim out As New System.Text.StringBuilder
        Dim d = st.Dir
        Dim gi = QuasaNoStore.Dx(
            "TransactionType~_SuppCode~_DueDate~_PbsDate~_InvNo~_SubTotal~_SalesTax~_Total~_PBSUser~_BatchID",
            "GI~_SUP1~_10/03/2026~_10/03/2026~_INV100~_100~_10~_110~_admin~_1",
            "Part~_Desc~_Supp~_Ord~_Nett~_PreTax~_SalesTax~_Price1~_UID",
            "P1~_Part P1~_5~_5~_10~_50~_5~_20~_0", "P2~_Part P2~_3~_3~_10~_30~_3~_20~_0")
        Dim ie = QuasaNoStore.Dx(
            "TransactionType~_CustCode~_DueDate~_PbsDate~_PackSlip~_SubTotal~_SalesTax~_Total~_PbsUser~_BatchID~_InvType~_Paymethod~_InvPaid~_AdjustStock",
            "IE~_C1~_10/03/2026~_10/03/2026~_A100~_40~_4~_44~_admin~_7~_I~_0~_0~_1",
            "Part~_Desc~_Supp~_Ord~_Nett~_Price~_UnitCost~_TaxCode~_UID",
            "P1~_Part P1~_2~_2~_40~_20~_10~_G~_0")
        Dim jobs = New List(Of String()) From {
            ({"getcustomerdatadx", "custcode,name,total", "C1", "0", "0", d, "p", "", ""}),
            ({"getpbsdatadx", "select CustCode, Phone from Customer", d, "p"}),
            ({"getpdx", "select Part from Product", d, "p"}),
            ({"getpbsdatadx", "select CustCode, Phone from Customer", d, "p"}),
            ({"getfieldsdx", "select * from Customer", d, "p"}),
            ({"getpbsdatadx", "select CustCode, Phone from Customer", d, "p"})}
        For Each rp In jobs
            Dim r As String
            Try
                r = st.S(rp)
            Catch ex As Exception
                r = "EXC " & ex.ToString()
            End Try
            out.AppendLine(Left(String.Join("|", rp).Replace(d, "D"), 60) & " => " & Left(r, 600))
        Next
        IO.File.WriteAllText("/tmp/probe12.txt", out.ToString())
    End Sub
End Class
