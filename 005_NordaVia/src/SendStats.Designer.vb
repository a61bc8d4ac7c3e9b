<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SendStats
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtStatus = New System.Windows.Forms.TextBox()
        Me.prgStatus = New System.Windows.Forms.ProgressBar()
        Me.SuspendLayout()
        '
        'txtStatus
        '
        Me.txtStatus.Location = New System.Drawing.Point(12, 12)
        Me.txtStatus.Multiline = True
        Me.txtStatus.Name = "txtStatus"
        Me.txtStatus.ReadOnly = True
        Me.txtStatus.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtStatus.Size = New System.Drawing.Size(460, 200)
        '
        'prgStatus
        '
        Me.prgStatus.Location = New System.Drawing.Point(12, 222)
        Me.prgStatus.Name = "prgStatus"
        Me.prgStatus.Size = New System.Drawing.Size(460, 20)
        '
        'SendStats
        '
        Me.ClientSize = New System.Drawing.Size(484, 254)
        Me.Controls.Add(Me.txtStatus)
        Me.Controls.Add(Me.prgStatus)
        Me.Name = "SendStats"
        Me.Text = "Send Sales"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents txtStatus As System.Windows.Forms.TextBox
    Friend WithEvents prgStatus As System.Windows.Forms.ProgressBar
End Class
