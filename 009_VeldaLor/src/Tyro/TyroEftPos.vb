' Runs one card payment when the control loads: the command string is split on "~" into a type and
' a dollar amount, the amount is turned into whole cents for the terminal adapter, and the outcome
' is raised once through CPEvents with a "close:" prefix. Option Compare Text makes the "refund"
' and "APPROVED" tests ignore case.
Option Compare Text
Imports Tyro.Integ

Namespace Tyro
    ''' <summary>
    ''' EFTPOS payment on the Tyro terminal. The command is the bridge's "tyroprocess~type~amount"
    ''' (type purchase or refund, amount in dollars). The result goes out through CPEvents as
    ''' "close:" then "APPROVED~amount~reference~authcode", or "!" and the reason.
    ''' </summary>
    Public Class TyroEftPos
        Inherits UserControl

        Public Event CPEvents(ByVal status As String)

        Private ReadOnly command As String
        Private ReadOnly lblStatus As New Label
        Private WithEvents terminal As New TerminalAdapter

        Public Sub New(ByVal cmd As String)
            command = cmd
            Me.Size = New Size(240, 120)
            lblStatus.Dock = DockStyle.Fill
            lblStatus.TextAlign = ContentAlignment.MiddleCenter
            lblStatus.Text = "Present card ..."
            Me.Controls.Add(lblStatus)
        End Sub

        Private Sub TyroEftPos_Load(sender As Object, e As EventArgs) Handles MyBase.Load
            ' BeginInvoke queues the payment to run after Load returns, so the control and its
            ' "Present card ..." label can appear before the terminal call starts.
            BeginInvoke(New Action(Sub() RaiseEvent CPEvents("close:" & processPayment())))
        End Sub

        Public Function processPayment() As String
            Dim fields() As String = command.Split("~"c)
            Dim type As String = If(fields.Length > 1, fields(1), "")
            Dim amountText As String = If(fields.Length > 2, Trim(fields(2)), "")
            If amountText = "" OrElse Not IsNumeric(amountText) OrElse Val(amountText) <= 0 Then
                Return "!Enter an amount to pay"
            End If
            ' Dollars become whole cents, so "12.5" gives 1250; a missing, non-numeric or
            ' non-positive amount has already returned above.
            Dim cents As Integer = CInt(Math.Round(Val(amountText) * 100))
            lblStatus.Text = "Processing " & Format(cents / 100, "0.00") & " ..."
            Dim r As TransactionResult
            ' Any type other than "refund", including an empty one, is sent as a purchase.
            If type = "refund" Then
                r = terminal.Refund(cents)
            Else
                r = terminal.Purchase(cents)
            End If
            If r.Result <> "APPROVED" Then Return "!" & r.Result
            Return r.Result & "~" & Format(r.AmountCents / 100, "0.00") & "~" & r.TransactionReference & "~" & r.AuthorisationCode
        End Function
    End Class
End Namespace
