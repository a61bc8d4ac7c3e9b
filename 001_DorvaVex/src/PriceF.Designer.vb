<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PriceF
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PriceF))
        Me.btnUpdatePriceFTick = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtLocation = New System.Windows.Forms.TextBox()
        Me.chkOnlyAB = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtGrpCode = New System.Windows.Forms.TextBox()
        Me.chkFHigherA = New System.Windows.Forms.CheckBox()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnUpdatePriceFTick
        '
        Me.btnUpdatePriceFTick.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnUpdatePriceFTick.Image = CType(resources.GetObject("btnUpdatePriceFTick.Image"), System.Drawing.Image)
        Me.btnUpdatePriceFTick.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnUpdatePriceFTick.Location = New System.Drawing.Point(379, 123)
        Me.btnUpdatePriceFTick.Name = "btnUpdatePriceFTick"
        Me.btnUpdatePriceFTick.Size = New System.Drawing.Size(92, 30)
        Me.btnUpdatePriceFTick.TabIndex = 2
        Me.btnUpdatePriceFTick.Text = "Update"
        Me.btnUpdatePriceFTick.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnUpdatePriceFTick.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(142, 53)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(110, 14)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Specific Location"
        '
        'txtLocation
        '
        Me.txtLocation.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLocation.Location = New System.Drawing.Point(258, 50)
        Me.txtLocation.Name = "txtLocation"
        Me.txtLocation.Size = New System.Drawing.Size(100, 22)
        Me.txtLocation.TabIndex = 1
        Me.txtLocation.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'chkOnlyAB
        '
        Me.chkOnlyAB.AutoSize = True
        Me.chkOnlyAB.Checked = True
        Me.chkOnlyAB.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkOnlyAB.Enabled = False
        Me.chkOnlyAB.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkOnlyAB.Location = New System.Drawing.Point(39, 135)
        Me.chkOnlyAB.Name = "chkOnlyAB"
        Me.chkOnlyAB.Size = New System.Drawing.Size(42, 18)
        Me.chkOnlyAB.TabIndex = 3
        Me.chkOnlyAB.Text = "...."
        Me.chkOnlyAB.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label2.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.DimGray
        Me.Label2.Location = New System.Drawing.Point(9, 11)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(493, 100)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = resources.GetString("Label2.Text")
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkFHigherA)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.txtGrpCode)
        Me.GroupBox1.Controls.Add(Me.chkOnlyAB)
        Me.GroupBox1.Controls.Add(Me.btnUpdatePriceFTick)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.txtLocation)
        Me.GroupBox1.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.Location = New System.Drawing.Point(9, 120)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(493, 169)
        Me.GroupBox1.TabIndex = 5
        Me.GroupBox1.TabStop = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(142, 21)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(112, 14)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Specific GrpCode"
        '
        'txtGrpCode
        '
        Me.txtGrpCode.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtGrpCode.Location = New System.Drawing.Point(258, 18)
        Me.txtGrpCode.Name = "txtGrpCode"
        Me.txtGrpCode.Size = New System.Drawing.Size(100, 22)
        Me.txtGrpCode.TabIndex = 0
        Me.txtGrpCode.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'chkFHigherA
        '
        Me.chkFHigherA.AutoSize = True
        Me.chkFHigherA.Checked = True
        Me.chkFHigherA.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkFHigherA.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkFHigherA.Location = New System.Drawing.Point(145, 88)
        Me.chkFHigherA.Name = "chkFHigherA"
        Me.chkFHigherA.Size = New System.Drawing.Size(266, 18)
        Me.chkFHigherA.TabIndex = 5
        Me.chkFHigherA.Text = "Only where Price F higher than Price A"
        Me.chkFHigherA.UseVisualStyleBackColor = True
        '
        'PriceF
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(514, 305)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Label2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MinimumSize = New System.Drawing.Size(408, 339)
        Me.Name = "PriceF"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "PriceF"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btnUpdatePriceFTick As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtLocation As System.Windows.Forms.TextBox
    Friend WithEvents chkOnlyAB As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtGrpCode As System.Windows.Forms.TextBox
    Friend WithEvents chkFHigherA As System.Windows.Forms.CheckBox
End Class
