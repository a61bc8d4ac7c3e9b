' About box of the sync program (written from its callers: Form1_Load sets lblVersionDate, PictureBox1_Click shows it).
Public Class AboutBox
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblVersionDate As New System.Windows.Forms.Label
    Friend WithEvents btnOK As New System.Windows.Forms.Button

    Public Sub New()
        Me.Text = "About " & Application.ProductName
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(360, 110)
        lblVersionDate.SetBounds(12, 20, 336, 40)
        btnOK.SetBounds(273, 70, 75, 25)
        btnOK.Text = "OK"
        btnOK.DialogResult = DialogResult.OK
        Me.AcceptButton = btnOK
        Me.Controls.AddRange(New Control() {lblVersionDate, btnOK})
    End Sub
End Class
