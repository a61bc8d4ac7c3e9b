' Stand-in for the Tyro EFTPOS payment terminal, a device: plain, it answers at once, approving a purchase
' or refund of a positive amount and declining any other, with a running transaction reference.
Namespace Tyro.Integ

    Public Class TransactionResult
        Public Property Result As String
        Public Property AmountCents As Integer
        Public Property TransactionReference As String
        Public Property AuthorisationCode As String
    End Class

    Public Class TerminalAdapter
        Private Shared lastRef As Integer
        Public ReadOnly Property MerchantId As String
        Public ReadOnly Property TerminalId As String

        Public Event TransactionCompleted(ByVal result As TransactionResult)

        Public Sub New(Optional ByVal merchantId As String = "", Optional ByVal terminalId As String = "")
            _MerchantId = merchantId
            _TerminalId = terminalId
        End Sub

        Public Function Purchase(ByVal amountCents As Integer) As TransactionResult
            Return Complete(amountCents)
        End Function

        Public Function Refund(ByVal amountCents As Integer) As TransactionResult
            Return Complete(amountCents)
        End Function

        Private Function Complete(ByVal amountCents As Integer) As TransactionResult
            Dim r As New TransactionResult With {.AmountCents = amountCents}
            If amountCents > 0 Then
                lastRef += 1
                r.Result = "APPROVED"
                r.TransactionReference = Now.ToString("yyMMddHHmmss") & lastRef.ToString("000")
                r.AuthorisationCode = (lastRef Mod 1000000).ToString("000000")
            Else
                r.Result = "DECLINED"
            End If
            RaiseEvent TransactionCompleted(r)
            Return r
        End Function
    End Class

End Namespace
