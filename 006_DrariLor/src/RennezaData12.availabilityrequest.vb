' Runs the availability lookup on its own STA thread with en-AU culture, waiting for it to finish
' and returning the data set it leaves in dsThreadResult.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Threading

Partial Class RennezaData12

    Friend Overloads Function availabilityrequest(ByVal AccessCode As String, ByVal ReqDS As DataSet) As DataSet
        ' Validate access code and return an error data set if invalid
        If Not ValidatePwd(AccessCode) Then
            Dim dsError As New DataSet
            dsError.DataSetName = "!Invalid AccessCode"
            Return dsError
        End If

        Dim newThread As New Thread(New ParameterizedThreadStart(AddressOf GetAvailability_Thread))
        newThread.SetApartmentState(ApartmentState.STA)
        newThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
        newThread.Start(ReqDS)
        ' Join blocks until the worker has assigned dsThreadResult, so the return below reads the
        ' finished result rather than a stale one.
        newThread.Join()

        Return dsThreadResult

    End Function

    Private Sub GetAvailability_Thread(ByVal reqds As Object)
        dsThreadResult = availabilityrequestOWS(reqds)
    End Sub

End Class
