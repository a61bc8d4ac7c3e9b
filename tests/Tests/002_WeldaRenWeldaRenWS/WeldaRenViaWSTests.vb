' 002: the claims-service proxy against the WeldaRen stand-in on the web host.
Public Class WeldaRenViaWSTests
    ''' <summary>
    ''' Each call starts the web host if needed and returns a new proxy whose Url points at the
    ''' service there.
    ''' </summary>
    Private Function Client() As WeldaRen.WeldaRenWS.WeldaRenViaWS
        WebHost.EnsureStarted()
        Return New WeldaRen.WeldaRenWS.WeldaRenViaWS With {.Url = "http://" & WebHost.Address & "/weldaren/WeldaRenViaWS.asmx"}
    End Function

    <Fact>
    Public Sub PreAuth_ApprovesAClaimAndRefusesOneWithoutMember()
        Dim reason As String = ""
        ' The third argument receives the refusal reason, which only the second call, without a
        ' member, fills.
        Assert.True(Client().PreAuth("<AuthRes><SupplierID>S1</SupplierID><MemberID>M7</MemberID><BSDocNum>17</BSDocNum><AuthAmt>1</AuthAmt></AuthRes>", True, reason))
        Assert.False(Client().PreAuth("<AuthRes><SupplierID>S1</SupplierID><AuthAmt>1</AuthAmt></AuthRes>", True, reason))
        Assert.Equal("Member ID missing", reason)
    End Sub

    <Fact>
    Public Sub AuthRequest_OnTheWrittenRequest_GivesAnAuthCode()
        Dim ws = Client()
        Dim req As String = ws.WriteAuthReqXML("123", "S1", "M7", 17, "123", 99.5)
        Dim rtn As String = ""
        ' The call returns 1 and writes the authorisation reply into rtn.
        Assert.Equal(1, ws.AuthRequest(req, True, rtn))
        Assert.StartsWith("<AuthCode>Global=WR", rtn)
        ' The points variant adds a Points element carrying the type passed in, here G.
        Assert.Contains("<Points Type='G'>", ws.WriteAuthReqXMLwithPoints("123", "S1", "M7", 17, "123", 99.5, True, "G", "u", "p"))
    End Sub

    <Fact>
    Public Sub PostDoc_AcceptsADocumentWithLines()
        Dim ws = Client()
        Assert.StartsWith("1", ws.PostDoc("<CNs><CN><Line><BSPID>P1</BSPID><Qty>2</Qty></Line></CN></CNs>", True))
        ' A document with an empty CN is refused with a result starting "0".
        Assert.StartsWith("0", ws.PostCustomDoc("<CNs><CN /></CNs>", "S1", True))
        Assert.Equal("1 - Claim processed", ws.ProcessRequest("<Claim />", True))
    End Sub
End Class
