Imports System.IO
Imports VeldaLor

Namespace VeldaLorTests
    ' Claims pre-authorisation from its screen (Capricorn, as the bridge's weldarenprocess opens it) against the WeldaRen stand-in.
    <Collection("VeldaLor screens")>
    Public Class ClaimsTests
        <Fact>
        Public Sub PreAuthorisationIsApproved()
            Dim store As String = ReportServiceHost.NewStore("insert into Customer (CustCode, Name, ID) values ('C1', 'Jo Smith', 'M123')")
            File.WriteAllText(store & "/pbs2cap.ini", "http://" & WebHost.Address & "/weldaren/WeldaRenViaWS.asmx" & vbCrLf & "SUP9")
            WebHost.EnsureStarted()
            Using c As New Net.WebClient
                GlobalSettings.mToken = c.UploadString("http://" & WebHost.Address & "/peachonline/peachonlineserver.aspx", "f=getservertoken")
            End Using
            Using claim As New Capricorn
                claim.readCommand({"weldarenprocess", store, "False", WebHost.Address, "C1", "0", ""})
                claim.ShowDialog()
                Assert.Equal("Approved", claim.returnResults)
            End Using
        End Sub
    End Class
End Namespace
