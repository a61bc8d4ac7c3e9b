' Posts queries to a remote server and routes data calls that arrive as Object arrays.
' simpleServerQuery passes the query through fnPOLKey, encodes it as UTF-8 and sends it as a
' form-encoded POST to the address from setProtocol. It returns the reply as text, or as base64
' when the reply is marked octet-stream. Each Obj method sets the thread culture, unpacks the
' array by position and calls WelriNia when isSQLConnection is true and JalneRio otherwise; the
' two paths read different positions.
Imports System.Threading
Imports System.Globalization

Namespace PeachOnlineServer
Partial Public Class PeachOnlineServer

    Friend Function simpleServerQuery(ByVal query As String, ByVal url As String) As String
        Using webClient As New Net.WebClient
            ' With no proxy set, the request goes straight to the server and ignores any system
            ' proxy settings.
            webClient.Proxy = Nothing
            webClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            ' An HTTP error status makes UploadData throw a WebException, which is not caught
            ' here, so the caller gets the exception rather than an empty reply.
            Dim responseBytes As Byte() = webClient.UploadData(New Uri(setProtocol(url)), "POST", Text.Encoding.UTF8.GetBytes(fnPOLKey(query)))
            ' Binary answers (getbinarydata, zipcopy) come back as base64 text.
            If webClient.ResponseHeaders("Content-Type") = "octet-stream" Then Return Convert.ToBase64String(responseBytes)
            Return Text.Encoding.UTF8.GetString(responseBytes)
        End Using
    End Function

    Public Function GetPBSDataDXObj(ByVal s() As Object) As String
        ' The culture is set before the array items are cast, so the string-to-number and
        ' string-to-Boolean casts here follow en-AU rules; the setting stays on the thread after
        ' the method returns.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        If isSQLConnection() Then
            ' Neither path reads s(1). The SQL path stops at s(5), while the other path also needs
            ' s(6) to s(8), so the array must hold at least nine items there.
            Return New PeachDataServerSQL.WelriNia().GetPBSDataSQLDX(CStr(s(0)), CStr(s(2)), CStr(s(3)), CInt(s(4)), CBool(s(5)))
        End If
        Return New QuasaNo.JalneRio().GetPBSDataDX(CStr(s(0)), CStr(s(2)), CStr(s(3)), CInt(s(4)), CBool(s(5)), "", CStr(s(6)), CBool(s(7)), CStr(s(8)))
    End Function

    Public Function GetUIDArrayDXObj(ByVal s() As Object) As String
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        If isSQLConnection() Then
            Return New PeachDataServerSQL.WelriNia().getuidarray(CStr(s(0)), CStr(s(1)), CInt(s(2)))
        End If
        Return New QuasaNo.JalneRio().getuidarray(CStr(s(0)), CStr(s(1)), CInt(s(2)), CStr(s(3)), CBool(s(4)))
    End Function

    Public Function UpdateSQLObj(ByVal s() As Object) As String
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        If isSQLConnection() Then
            ' The SQL class receives the whole array and does its own unpacking.
            Return New PeachDataServerSQL.WelriNia().UpdateSQLObj(s)
        End If
        Return New QuasaNo.JalneRio().UpdateSQL(CStr(s(0)), CStr(s(1)), CStr(s(2)), CStr(s(3)), CBool(s(4)), CStr(s(5)))
    End Function

    Public Function GetCustomerPricingDTObj(ByVal s() As Object) As DataTable
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        If isSQLConnection() Then
            Return New PeachDataServerSQL.WelriNia().GetCustomerPricingDTObj(s)
        End If
        Return New QuasaNo.JalneRio().GetCustomerPricingDT(CType(s(0), DataTable), CStr(s(1)), CStr(s(2)), CBool(s(3)), CBool(s(4)), CBool(s(5)), CStr(s(6)), CBool(s(7)), CStr(s(8)), CBool(s(9)))
    End Function

    Public Function GetProductDetailsDXObj(ByVal s() As Object) As String
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        ' There is no isSQLConnection check here, so both kinds of connection go to JalneRio.
        Return New QuasaNo.JalneRio().GetProductDetailsDX(CStr(s(0)), CStr(s(1)), CStr(s(2)), CStr(s(3)), CStr(s(4)), CBool(s(5)), CStr(s(6)), CStr(s(7)), CBool(s(8)), CStr(s(9)))
    End Function

    Public Function GetCustomerRefPricingDTObj(ByVal s() As Object) As DataTable
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        If isSQLConnection() Then
            Return New PeachDataServerSQL.WelriNia().GetCustomerRefPricingDT(CType(s(0), DataTable), CStr(s(1)), CStr(s(2)))
        End If
        Return New QuasaNo.JalneRio().GetCustomerRefPricingDT(CType(s(0), DataTable), CStr(s(1)), CStr(s(2)))
    End Function

End Class

''' <summary>Holds a piece of work that returns a Task; DoWork starts it.</summary>
Friend Class WorkerClass
    Private ReadOnly work As Func(Of Task)

    Friend Sub New(ByVal work As Func(Of Task))
        Me.work = work
    End Sub

    ''' <summary>
    ''' Each call invokes the stored function again and returns whatever Task it gives.
    ''' </summary>
    Friend Function DoWork() As Task
        Return work()
    End Function
End Class
End Namespace
