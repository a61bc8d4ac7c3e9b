<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VELVATIXCheckBox
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.chkLabel = New System.Windows.Forms.Label()
        Me.chkPic = New System.Windows.Forms.PictureBox()
        CType(Me.chkPic, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'chkLabel
        '
        Me.chkLabel.AutoEllipsis = True
        Me.chkLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chkLabel.Font = New System.Drawing.Font("Calibri", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkLabel.ForeColor = System.Drawing.Color.DimGray
        Me.chkLabel.Location = New System.Drawing.Point(38, 0)
        Me.chkLabel.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.chkLabel.Name = "chkLabel"
        Me.chkLabel.Size = New System.Drawing.Size(162, 38)
        Me.chkLabel.TabIndex = 1
        Me.chkLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkPic
        '
        Me.chkPic.BackColor = System.Drawing.Color.Transparent
        Me.chkPic.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.chkPic.Dock = System.Windows.Forms.DockStyle.Left
        Me.chkPic.Image = My.Resources.unchecked19
        Me.chkPic.Location = New System.Drawing.Point(0, 0)
        Me.chkPic.Margin = New System.Windows.Forms.Padding(0)
        Me.chkPic.Name = "chkPic"
        Me.chkPic.Size = New System.Drawing.Size(38, 38)
        Me.chkPic.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.chkPic.TabIndex = 0
        Me.chkPic.TabStop = False
        '
        'VELVATIXCheckBox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(12.0!, 25.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.chkLabel)
        Me.Controls.Add(Me.chkPic)
        Me.Margin = New System.Windows.Forms.Padding(0)
        Me.Name = "VELVATIXCheckBox"
        Me.Size = New System.Drawing.Size(200, 38)
        CType(Me.chkPic, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents chkPic As System.Windows.Forms.PictureBox
    Friend WithEvents chkLabel As System.Windows.Forms.Label

End Class
