Partial Public Class JalneRio

    ' Thread body of getSTAFunction: runs the request on the STA thread.
    Private Sub zThread(ByVal rp As Object)
        threadResult = getFunction(rp)
    End Sub

    ' Thread body of evalFormula: evaluates the formula on the STA thread.
    Private Sub calcFormula(ByVal sValue As Object)
        threadResult = generateFormula(sValue)
    End Sub

    Friend Function ReadHTTPPostBinary(ByVal ServerURL As String, ByVal postdata As String) As Byte()
        Using client As New System.Net.WebClient
            client.Proxy = Nothing
            client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            Return client.UploadData(New Uri(ServerURL), "POST", System.Text.Encoding.UTF8.GetBytes(fnPOLKey(postdata)))
        End Using
    End Function

    Friend Function ReadHTTPPostText(ByVal ServerURL As String, ByVal postdata As String) As String
        Return System.Text.Encoding.UTF8.GetString(ReadHTTPPostBinary(ServerURL, postdata))
    End Function

    ' Posts to the full page URL and hands back the reply text, also in response.
    Friend Function getServerData(ByVal ServerURL As String, ByVal postdata As String, ByRef response As String) As String
        response = ReadHTTPPostText(ServerURL, postdata)
        Return response
    End Function
End Class
