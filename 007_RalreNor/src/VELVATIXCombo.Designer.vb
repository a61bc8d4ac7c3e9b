<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VELVATIXCombo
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
        Me.VelvatixPanel2 = New RalreNor.VELVATIXPanel()
        Me.ListView1 = New System.Windows.Forms.ListView()
        Me.VelvatixPanel3 = New RalreNor.VELVATIXPanel()
        Me.VelvatixPanel1 = New RalreNor.VELVATIXPanel()
        Me.lblColumn1 = New System.Windows.Forms.Label()
        Me.lblColumn2 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.VelvatixPanel2.SuspendLayout()
        Me.VelvatixPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'VelvatixPanel2
        '
        Me.VelvatixPanel2.BackColor = System.Drawing.SystemColors.Control
        Me.VelvatixPanel2.BorderColor = System.Drawing.Color.Empty
        Me.VelvatixPanel2.BorderColorBottom = System.Drawing.Color.Gray
        Me.VelvatixPanel2.BorderColorLeft = System.Drawing.Color.Gray
        Me.VelvatixPanel2.BorderColorRight = System.Drawing.Color.Gray
        Me.VelvatixPanel2.BorderColorTop = System.Drawing.Color.White
        Me.VelvatixPanel2.Controls.Add(Me.ListView1)
        Me.VelvatixPanel2.Controls.Add(Me.VelvatixPanel3)
        Me.VelvatixPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.VelvatixPanel2.Location = New System.Drawing.Point(0, 22)
        Me.VelvatixPanel2.Name = "VelvatixPanel2"
        Me.VelvatixPanel2.Size = New System.Drawing.Size(200, 0)
        Me.VelvatixPanel2.TabIndex = 1
        '
        'ListView1
        '
        Me.ListView1.Activation = System.Windows.Forms.ItemActivation.OneClick
        Me.ListView1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListView1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ListView1.FullRowSelect = True
        Me.ListView1.HideSelection = False
        Me.ListView1.LabelWrap = False
        Me.ListView1.Location = New System.Drawing.Point(0, 0)
        Me.ListView1.MultiSelect = False
        Me.ListView1.Name = "ListView1"
        Me.ListView1.Size = New System.Drawing.Size(200, 0)
        Me.ListView1.TabIndex = 9
        Me.ListView1.UseCompatibleStateImageBehavior = False
        '
        'VelvatixPanel3
        '
        Me.VelvatixPanel3.BackgroundImage = My.Resources.Resources.cb_silver
        Me.VelvatixPanel3.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.VelvatixPanel3.BorderColor = System.Drawing.Color.Empty
        Me.VelvatixPanel3.BorderColorBottom = System.Drawing.Color.Gray
        Me.VelvatixPanel3.BorderColorLeft = System.Drawing.Color.Gray
        Me.VelvatixPanel3.BorderColorRight = System.Drawing.Color.Gray
        Me.VelvatixPanel3.BorderColorTop = System.Drawing.Color.Gray
        Me.VelvatixPanel3.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.VelvatixPanel3.Location = New System.Drawing.Point(0, -5)
        Me.VelvatixPanel3.Name = "VelvatixPanel3"
        Me.VelvatixPanel3.Size = New System.Drawing.Size(200, 5)
        Me.VelvatixPanel3.TabIndex = 8
        '
        'VelvatixPanel1
        '
        Me.VelvatixPanel1.BackgroundImage = My.Resources.Resources.cb_silver
        Me.VelvatixPanel1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.VelvatixPanel1.BorderColor = System.Drawing.Color.Empty
        Me.VelvatixPanel1.BorderColorBottom = System.Drawing.Color.Gray
        Me.VelvatixPanel1.BorderColorLeft = System.Drawing.Color.Gray
        Me.VelvatixPanel1.BorderColorRight = System.Drawing.Color.Gray
        Me.VelvatixPanel1.BorderColorTop = System.Drawing.Color.Gray
        Me.VelvatixPanel1.Controls.Add(Me.lblColumn1)
        Me.VelvatixPanel1.Controls.Add(Me.lblColumn2)
        Me.VelvatixPanel1.Controls.Add(Me.Panel1)
        Me.VelvatixPanel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.VelvatixPanel1.Location = New System.Drawing.Point(0, 0)
        Me.VelvatixPanel1.Name = "VelvatixPanel1"
        Me.VelvatixPanel1.Padding = New System.Windows.Forms.Padding(1, 1, 1, 1)
        Me.VelvatixPanel1.Size = New System.Drawing.Size(200, 22)
        Me.VelvatixPanel1.TabIndex = 0
        '
        'lblColumn1
        '
        Me.lblColumn1.AutoEllipsis = True
        Me.lblColumn1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblColumn1.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblColumn1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblColumn1.Location = New System.Drawing.Point(1, 1)
        Me.lblColumn1.Name = "lblColumn1"
        Me.lblColumn1.Padding = New System.Windows.Forms.Padding(3, 1, 0, 0)
        Me.lblColumn1.Size = New System.Drawing.Size(90, 20)
        Me.lblColumn1.TabIndex = 5
        '
        'lblColumn2
        '
        Me.lblColumn2.AutoEllipsis = True
        Me.lblColumn2.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblColumn2.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblColumn2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblColumn2.Location = New System.Drawing.Point(91, 1)
        Me.lblColumn2.Name = "lblColumn2"
        Me.lblColumn2.Padding = New System.Windows.Forms.Padding(3, 1, 0, 0)
        Me.lblColumn2.Size = New System.Drawing.Size(88, 20)
        Me.lblColumn2.TabIndex = 4
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.Control
        Me.Panel1.BackgroundImage = My.Resources.Resources.Combo_Down
        Me.Panel1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel1.Location = New System.Drawing.Point(179, 1)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(20, 20)
        Me.Panel1.TabIndex = 1
        '
        'VELVATIXCombo
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.Controls.Add(Me.VelvatixPanel2)
        Me.Controls.Add(Me.VelvatixPanel1)
        Me.DoubleBuffered = True
        Me.Name = "VELVATIXCombo"
        Me.Size = New System.Drawing.Size(200, 22)
        Me.VelvatixPanel2.ResumeLayout(False)
        Me.VelvatixPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents VelvatixPanel1 As RalreNor.VELVATIXPanel
    Friend WithEvents lblColumn2 As System.Windows.Forms.Label
    Friend WithEvents VelvatixPanel2 As RalreNor.VELVATIXPanel
    Friend WithEvents VelvatixPanel3 As RalreNor.VELVATIXPanel
    Friend WithEvents ListView1 As System.Windows.Forms.ListView
    Friend WithEvents lblColumn1 As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel

End Class
