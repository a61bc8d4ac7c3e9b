' Start form of the sales upload (written from its callers in GetSalesData12/20: txtStatus, prgStatus).
' It takes the store and server from its settings, picks the class for the database version and sends
' the product lines, then the summary lines.
Public Class SendStats

    Private Sub SendStats_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Share.ServerIP = My.Settings.ServerIP
        Share.StoreCode = My.Settings.StoreCode
        Share.StoreName = My.Settings.StoreName
        Share.DBLocation = My.Settings.DBLocation
        Share.ServerLocation = My.Settings.ServerLocation
        Application.DoEvents()
        If accessVersion() = 12 Then
            Dim sales As New GetSalesData12
            sales.sendStktransSales()
            sales.sendPbstransSales()
        Else
            Dim sales As New GetSalesData20
            sales.sendStktransSales()
            sales.sendPbstransSales()
        End If
    End Sub

End Class
