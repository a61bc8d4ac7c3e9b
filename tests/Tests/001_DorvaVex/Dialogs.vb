' Answers the message and input boxes a job shows, as its user would, and keeps their texts (001 and 003 tests).
Public Class Dialogs
    Implements IDisposable

    Public ReadOnly Texts As New List(Of String)
    ' What the user types into an input box.
    Public Typed As String = ""
    Private ReadOnly answer As DialogResult
    Private WithEvents tick As New Timer With {.Interval = 50}

    Public Sub New(Optional answer As DialogResult = DialogResult.Yes)
        Me.answer = answer
        tick.Start()
    End Sub

    Private Sub tick_Tick(sender As Object, e As EventArgs) Handles tick.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If f.GetType.Name = "MessageBoxForm" Then
                Texts.Add(CStr(f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)))
                f.DialogResult = answer
                f.Close()
            ElseIf f.GetType Is GetType(Form) AndAlso f.AcceptButton IsNot Nothing AndAlso f.Visible Then ' an input box
                Texts.Add(f.Text)
                f.Controls.OfType(Of TextBox)().First().Text = Typed
                f.AcceptButton.PerformClick()
            End If
        Next
    End Sub

    ' Lets the forms run until the condition holds (or the time is up).
    Public Shared Function Until(cond As Func(Of Boolean), Optional seconds As Integer = 30) As Boolean
        Dim limit As Date = Now.AddSeconds(seconds)
        While Not cond() AndAlso Now < limit
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return cond()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        tick.Stop()
    End Sub
End Class
