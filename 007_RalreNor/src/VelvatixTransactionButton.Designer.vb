<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VelvatixTransactionButton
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
        Me.btnPanel = New System.Windows.Forms.Panel()
        Me.btnImage = New System.Windows.Forms.PictureBox()
        Me.btnLabel = New System.Windows.Forms.Label()
        Me.btnPanel.SuspendLayout()
        CType(Me.btnImage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnPanel
        '
        Me.btnPanel.Controls.Add(Me.btnLabel)
        Me.btnPanel.Controls.Add(Me.btnImage)
        Me.btnPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnPanel.Location = New System.Drawing.Point(0, 0)
        Me.btnPanel.Name = "btnPanel"
        Me.btnPanel.Size = New System.Drawing.Size(95, 50)
        Me.btnPanel.TabIndex = 2
        '
        'btnImage
        '
        Me.btnImage.BackColor = System.Drawing.Color.Transparent
        Me.btnImage.ImageLocation = ""
        Me.btnImage.Location = New System.Drawing.Point(3, 10)
        Me.btnImage.Name = "btnImage"
        Me.btnImage.Size = New System.Drawing.Size(32, 32)
        Me.btnImage.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.btnImage.TabIndex = 1
        Me.btnImage.TabStop = False
        '
        'btnLabel
        '
        Me.btnLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnLabel.Location = New System.Drawing.Point(38, 0)
        Me.btnLabel.Name = "btnLabel"
        Me.btnLabel.Size = New System.Drawing.Size(55, 50)
        Me.btnLabel.TabIndex = 2
        Me.btnLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'VelvatixTransactionButton
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.btnPanel)
        Me.Name = "VelvatixTransactionButton"
        Me.Size = New System.Drawing.Size(95, 50)
        Me.btnPanel.ResumeLayout(False)
        CType(Me.btnImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnPanel As System.Windows.Forms.Panel
    Friend WithEvents btnLabel As System.Windows.Forms.Label
    Friend WithEvents btnImage As System.Windows.Forms.PictureBox

End Class
