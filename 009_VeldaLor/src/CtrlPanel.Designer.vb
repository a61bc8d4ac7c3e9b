<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CtrlPanel
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnlCtrlPanel = New System.Windows.Forms.Panel()
        Me.SuspendLayout()
        '
        'pnlCtrlPanel
        '
        Me.pnlCtrlPanel.AutoSize = True
        Me.pnlCtrlPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlCtrlPanel.Location = New System.Drawing.Point(0, 0)
        Me.pnlCtrlPanel.Name = "pnlCtrlPanel"
        Me.pnlCtrlPanel.Size = New System.Drawing.Size(274, 174)
        Me.pnlCtrlPanel.TabIndex = 0
        '
        'CtrlPanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(274, 174)
        Me.Controls.Add(Me.pnlCtrlPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "CtrlPanel"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Control Panel"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents pnlCtrlPanel As System.Windows.Forms.Panel

End Class
