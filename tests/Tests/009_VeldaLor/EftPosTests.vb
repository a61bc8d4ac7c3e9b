Namespace VeldaLorTests
    ' The bridge's tyroprocess job: the EftPos screen runs the payment on the terminal and keeps its answer.
    <Collection("VeldaLor screens")>
    Public Class EftPosTests
        Private Function Pay(amount As String) As String
            Dim screen As New VeldaLor.EftPos
            screen.readCommand({"tyroprocess", "purchase", amount})
            screen.ShowDialog()
            Return screen.returnResults
        End Function

        <Fact>
        Public Sub PaymentIsApproved()
            Assert.StartsWith("APPROVED~12.50~", Pay("12.50"))
        End Sub

        <Fact>
        Public Sub EmptyAmountGetsMessage()
            Assert.Equal("!Enter an amount to pay", Pay(""))
        End Sub
    End Class
End Namespace
