''' <summary>
''' The payment methods of the suite by code; names come from the data engine's list (QuasaNo PBS).
''' </summary>
Public Class PaymentSourceListing
    Public Function getPaymentName(ByVal code As String) As String
        Return QuasaNo.PBS.getPaymentName(code)
    End Function
End Class
