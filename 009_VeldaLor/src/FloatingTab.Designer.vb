<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FloatingTab
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.pnlModal = New System.Windows.Forms.Panel()
        Me.pnlStatus = New System.Windows.Forms.Panel()
        Me.prgStatus = New System.Windows.Forms.ProgressBar()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.timerProgressBar = New System.Windows.Forms.Timer(Me.components)
        Me.picStatus = New System.Windows.Forms.PictureBox()
        Me.pnlModal.SuspendLayout()
        Me.pnlStatus.SuspendLayout()
        CType(Me.picStatus, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlModal
        '
        Me.pnlModal.BackColor = System.Drawing.Color.FromArgb(CType(CType(52, Byte), Integer), CType(CType(72, Byte), Integer), CType(CType(105, Byte), Integer))
        Me.pnlModal.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.pnlModal.Controls.Add(Me.pnlStatus)
        Me.pnlModal.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlModal.Location = New System.Drawing.Point(0, 0)
        Me.pnlModal.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlModal.Name = "pnlModal"
        Me.pnlModal.Size = New System.Drawing.Size(896, 391)
        Me.pnlModal.TabIndex = 22
        '
        'pnlStatus
        '
        Me.pnlStatus.BackColor = System.Drawing.Color.Transparent
        Me.pnlStatus.Controls.Add(Me.prgStatus)
        Me.pnlStatus.Controls.Add(Me.picStatus)
        Me.pnlStatus.Controls.Add(Me.lblStatus)
        Me.pnlStatus.Location = New System.Drawing.Point(68, 56)
        Me.pnlStatus.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlStatus.Name = "pnlStatus"
        Me.pnlStatus.Size = New System.Drawing.Size(381, 125)
        Me.pnlStatus.TabIndex = 13
        '
        'prgStatus
        '
        Me.prgStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.prgStatus.Location = New System.Drawing.Point(0, 115)
        Me.prgStatus.Margin = New System.Windows.Forms.Padding(4)
        Me.prgStatus.Name = "prgStatus"
        Me.prgStatus.Size = New System.Drawing.Size(381, 10)
        Me.prgStatus.TabIndex = 68
        Me.prgStatus.Tag = ""
        '
        'lblStatus
        '
        Me.lblStatus.BackColor = System.Drawing.Color.Transparent
        Me.lblStatus.Font = New System.Drawing.Font("Arial Unicode MS", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.lblStatus.Location = New System.Drawing.Point(106, 54)
        Me.lblStatus.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(256, 29)
        Me.lblStatus.TabIndex = 13
        Me.lblStatus.Text = "Connecting..."
        '
        'timerProgressBar
        '
        '
        'picStatus
        '
        Me.picStatus.Image = My.Resources.Resources.server_to_client
        Me.picStatus.Location = New System.Drawing.Point(25, 42)
        Me.picStatus.Margin = New System.Windows.Forms.Padding(4)
        Me.picStatus.Name = "picStatus"
        Me.picStatus.Size = New System.Drawing.Size(40, 40)
        Me.picStatus.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picStatus.TabIndex = 14
        Me.picStatus.TabStop = False
        '
        'FloatingTab
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.pnlModal)
        Me.Name = "FloatingTab"
        Me.Size = New System.Drawing.Size(896, 391)
        Me.pnlModal.ResumeLayout(False)
        Me.pnlStatus.ResumeLayout(False)
        CType(Me.picStatus, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlModal As System.Windows.Forms.Panel
    Friend WithEvents pnlStatus As System.Windows.Forms.Panel
    Friend WithEvents prgStatus As System.Windows.Forms.ProgressBar
    Friend WithEvents picStatus As System.Windows.Forms.PictureBox
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents timerProgressBar As System.Windows.Forms.Timer

End Class
