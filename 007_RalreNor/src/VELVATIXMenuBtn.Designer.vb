<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VELVATIXMenuBtn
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
        Me.btnImage = New System.Windows.Forms.PictureBox()
        Me.btnLabel = New System.Windows.Forms.Label()
        CType(Me.btnImage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnImage
        '
        Me.btnImage.ImageLocation = ""
        Me.btnImage.Location = New System.Drawing.Point(2, 12)
        Me.btnImage.Name = "btnImage"
        Me.btnImage.Size = New System.Drawing.Size(24, 24)
        Me.btnImage.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.btnImage.TabIndex = 1
        Me.btnImage.TabStop = False
        '
        'btnLabel
        '
        Me.btnLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnLabel.Location = New System.Drawing.Point(36, 15)
        Me.btnLabel.Name = "btnLabel"
        Me.btnLabel.Size = New System.Drawing.Size(60, 20)
        Me.btnLabel.TabIndex = 2
        Me.btnLabel.Text = "Edit "
        '
        'VELVATIXMenuBtn
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.btnLabel)
        Me.Controls.Add(Me.btnImage)
        Me.Name = "VELVATIXMenuBtn"
        Me.Size = New System.Drawing.Size(98, 48)
        CType(Me.btnImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnImage As System.Windows.Forms.PictureBox
    Friend WithEvents btnLabel As System.Windows.Forms.Label

End Class
