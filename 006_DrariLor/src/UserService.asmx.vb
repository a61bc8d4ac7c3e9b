' Validates an access code, then runs the availability request on a separate STA thread using
' en-AU culture, waits for it, and returns the DataSet that thread leaves in dsThreadResult.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports POSInterface
Imports System.Security.Cryptography
Imports System.Threading

Partial Friend Class RennezaData

    Friend Function availabilityrequest(ByVal AccessCode As String _
        , ByVal ReqDS As DataSet) As DataSet

        If ValidatePwd(AccessCode) = False Then
            ' A rejected code gets an empty DataSet whose name carries the error text.
            Dim tossDS As New DataSet
            tossDS.DataSetName = "!Invalid AccessCode"
            Return tossDS
        End If

        Dim perfThread As Thread
        perfThread = New Thread(AddressOf letsperform)
        perfThread.SetApartmentState(ApartmentState.STA)
        perfThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
        perfThread.Start(ReqDS)
        ' Join blocks until letsperform has set dsThreadResult.
        perfThread.Join()

        availabilityrequest = dsThreadResult

    End Function

    Private Sub letsperform(ByVal reqds As Object)
        ' Passes the result back through the shared field.
        dsThreadResult = availabilityrequestOWS(reqds)
    End Sub

End Class
