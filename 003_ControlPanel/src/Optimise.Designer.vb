<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Optimise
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Optimise))
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbGraphHistory = New System.Windows.Forms.ComboBox()
        Me.cmbGLHistory = New System.Windows.Forms.ComboBox()
        Me.chkUNDO999 = New System.Windows.Forms.CheckBox()
        Me.chk999 = New System.Windows.Forms.CheckBox()
        Me.chkOptimise = New System.Windows.Forms.CheckBox()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.chkDueDate = New System.Windows.Forms.CheckBox()
        Me.btnConnect = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.txtDB = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtNewPBOFileSize = New System.Windows.Forms.TextBox()
        Me.lblCaption = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtPBOFileSize = New System.Windows.Forms.TextBox()
        Me.txtNewPBSFileSize = New System.Windows.Forms.TextBox()
        Me.txtPBSFileSize = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.picCaption = New System.Windows.Forms.PictureBox()
        Me.pnlCaption = New System.Windows.Forms.Panel()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.txtPassWord = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cmdRebuild = New System.Windows.Forms.Button()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.ssGenStats = New System.Windows.Forms.StatusStrip()
        Me.Panel2.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picCaption, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlCaption.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.ssGenStats.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(28, 134)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(90, 16)
        Me.Label6.TabIndex = 44
        Me.Label6.Text = "Graph History"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(28, 101)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(70, 16)
        Me.Label1.TabIndex = 43
        Me.Label1.Text = "GL History"
        '
        'cmbGraphHistory
        '
        Me.cmbGraphHistory.Enabled = False
        Me.cmbGraphHistory.FormattingEnabled = True
        Me.cmbGraphHistory.Location = New System.Drawing.Point(125, 133)
        Me.cmbGraphHistory.Name = "cmbGraphHistory"
        Me.cmbGraphHistory.Size = New System.Drawing.Size(214, 21)
        Me.cmbGraphHistory.TabIndex = 42
        '
        'cmbGLHistory
        '
        Me.cmbGLHistory.Enabled = False
        Me.cmbGLHistory.FormattingEnabled = True
        Me.cmbGLHistory.Location = New System.Drawing.Point(125, 100)
        Me.cmbGLHistory.Name = "cmbGLHistory"
        Me.cmbGLHistory.Size = New System.Drawing.Size(214, 21)
        Me.cmbGLHistory.TabIndex = 41
        '
        'chkUNDO999
        '
        Me.chkUNDO999.AutoSize = True
        Me.chkUNDO999.Cursor = System.Windows.Forms.Cursors.Hand
        Me.chkUNDO999.Enabled = False
        Me.chkUNDO999.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkUNDO999.Location = New System.Drawing.Point(312, 21)
        Me.chkUNDO999.Name = "chkUNDO999"
        Me.chkUNDO999.Size = New System.Drawing.Size(149, 20)
        Me.chkUNDO999.TabIndex = 39
        Me.chkUNDO999.Text = "UNDO 9.99 Structure"
        Me.chkUNDO999.UseVisualStyleBackColor = True
        Me.chkUNDO999.Visible = False
        '
        'chk999
        '
        Me.chk999.AutoSize = True
        Me.chk999.Cursor = System.Windows.Forms.Cursors.Hand
        Me.chk999.Enabled = False
        Me.chk999.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chk999.Location = New System.Drawing.Point(312, 58)
        Me.chk999.Name = "chk999"
        Me.chk999.Size = New System.Drawing.Size(106, 20)
        Me.chk999.TabIndex = 38
        Me.chk999.Text = "9.99 Structure"
        Me.chk999.UseVisualStyleBackColor = True
        Me.chk999.Visible = False
        '
        'chkOptimise
        '
        Me.chkOptimise.AutoSize = True
        Me.chkOptimise.Cursor = System.Windows.Forms.Cursors.Hand
        Me.chkOptimise.Enabled = False
        Me.chkOptimise.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkOptimise.Location = New System.Drawing.Point(31, 21)
        Me.chkOptimise.Name = "chkOptimise"
        Me.chkOptimise.Size = New System.Drawing.Size(198, 20)
        Me.chkOptimise.TabIndex = 36
        Me.chkOptimise.Text = "Optimise Database Structure"
        Me.chkOptimise.UseVisualStyleBackColor = True
        '
        'Panel2
        '
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel2.Controls.Add(Me.Label6)
        Me.Panel2.Controls.Add(Me.Label1)
        Me.Panel2.Controls.Add(Me.cmbGraphHistory)
        Me.Panel2.Controls.Add(Me.cmbGLHistory)
        Me.Panel2.Controls.Add(Me.chkUNDO999)
        Me.Panel2.Controls.Add(Me.chk999)
        Me.Panel2.Controls.Add(Me.chkDueDate)
        Me.Panel2.Controls.Add(Me.chkOptimise)
        Me.Panel2.Location = New System.Drawing.Point(25, 180)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(493, 171)
        Me.Panel2.TabIndex = 51
        '
        'chkDueDate
        '
        Me.chkDueDate.AutoSize = True
        Me.chkDueDate.Cursor = System.Windows.Forms.Cursors.Hand
        Me.chkDueDate.Enabled = False
        Me.chkDueDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkDueDate.Location = New System.Drawing.Point(31, 58)
        Me.chkDueDate.Name = "chkDueDate"
        Me.chkDueDate.Size = New System.Drawing.Size(219, 20)
        Me.chkDueDate.TabIndex = 37
        Me.chkDueDate.Text = "Sort by BatchNo (Instead of UID)"
        Me.chkDueDate.UseVisualStyleBackColor = True
        '
        'btnConnect
        '
        Me.btnConnect.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnConnect.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnConnect.Location = New System.Drawing.Point(354, 13)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(75, 37)
        Me.btnConnect.TabIndex = 52
        Me.btnConnect.Text = "Connect"
        Me.btnConnect.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(439, 13)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(33, 37)
        Me.PictureBox1.TabIndex = 51
        Me.PictureBox1.TabStop = False
        '
        'txtDB
        '
        Me.txtDB.Location = New System.Drawing.Point(98, 22)
        Me.txtDB.Name = "txtDB"
        Me.txtDB.Size = New System.Drawing.Size(237, 20)
        Me.txtDB.TabIndex = 2
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(24, 26)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(69, 16)
        Me.Label2.TabIndex = 49
        Me.Label2.Text = "DB Folder"
        '
        'txtNewPBOFileSize
        '
        Me.txtNewPBOFileSize.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtNewPBOFileSize.Location = New System.Drawing.Point(221, 88)
        Me.txtNewPBOFileSize.Name = "txtNewPBOFileSize"
        Me.txtNewPBOFileSize.ReadOnly = True
        Me.txtNewPBOFileSize.Size = New System.Drawing.Size(117, 22)
        Me.txtNewPBOFileSize.TabIndex = 48
        '
        'lblCaption
        '
        Me.lblCaption.AutoSize = True
        Me.lblCaption.BackColor = System.Drawing.Color.Transparent
        Me.lblCaption.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCaption.ForeColor = System.Drawing.Color.Silver
        Me.lblCaption.Location = New System.Drawing.Point(35, 6)
        Me.lblCaption.Name = "lblCaption"
        Me.lblCaption.Size = New System.Drawing.Size(145, 20)
        Me.lblCaption.TabIndex = 0
        Me.lblCaption.Text = "Optimise Database"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(24, 92)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(36, 16)
        Me.Label7.TabIndex = 47
        Me.Label7.Text = "PBO"
        '
        'txtPBOFileSize
        '
        Me.txtPBOFileSize.Location = New System.Drawing.Point(98, 88)
        Me.txtPBOFileSize.Name = "txtPBOFileSize"
        Me.txtPBOFileSize.ReadOnly = True
        Me.txtPBOFileSize.Size = New System.Drawing.Size(117, 20)
        Me.txtPBOFileSize.TabIndex = 46
        '
        'txtNewPBSFileSize
        '
        Me.txtNewPBSFileSize.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtNewPBSFileSize.Location = New System.Drawing.Point(221, 61)
        Me.txtNewPBSFileSize.Name = "txtNewPBSFileSize"
        Me.txtNewPBSFileSize.ReadOnly = True
        Me.txtNewPBSFileSize.Size = New System.Drawing.Size(117, 22)
        Me.txtNewPBSFileSize.TabIndex = 45
        '
        'txtPBSFileSize
        '
        Me.txtPBSFileSize.Location = New System.Drawing.Point(98, 62)
        Me.txtPBSFileSize.Name = "txtPBSFileSize"
        Me.txtPBSFileSize.ReadOnly = True
        Me.txtPBSFileSize.Size = New System.Drawing.Size(117, 20)
        Me.txtPBSFileSize.TabIndex = 44
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(24, 64)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(35, 16)
        Me.Label3.TabIndex = 43
        Me.Label3.Text = "PBS"
        '
        'picCaption
        '
        Me.picCaption.BackColor = System.Drawing.Color.Transparent
        Me.picCaption.Image = Global.ControlPanel.My.Resources.Resources.data_refresh_32
        Me.picCaption.Location = New System.Drawing.Point(4, 3)
        Me.picCaption.Name = "picCaption"
        Me.picCaption.Size = New System.Drawing.Size(24, 24)
        Me.picCaption.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picCaption.TabIndex = 1
        Me.picCaption.TabStop = False
        '
        'pnlCaption
        '
        Me.pnlCaption.BackgroundImage = Global.ControlPanel.My.Resources.Resources.Menu_DarkBlue
        Me.pnlCaption.Controls.Add(Me.picCaption)
        Me.pnlCaption.Controls.Add(Me.lblCaption)
        Me.pnlCaption.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlCaption.Location = New System.Drawing.Point(0, 0)
        Me.pnlCaption.Name = "pnlCaption"
        Me.pnlCaption.Size = New System.Drawing.Size(540, 32)
        Me.pnlCaption.TabIndex = 46
        '
        'Timer1
        '
        '
        'txtPassWord
        '
        Me.txtPassWord.Enabled = False
        Me.txtPassWord.Location = New System.Drawing.Point(151, 377)
        Me.txtPassWord.Name = "txtPassWord"
        Me.txtPassWord.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassWord.Size = New System.Drawing.Size(115, 20)
        Me.txtPassWord.TabIndex = 45
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(51, 381)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(68, 16)
        Me.Label5.TabIndex = 49
        Me.Label5.Text = "Password"
        '
        'cmdRebuild
        '
        Me.cmdRebuild.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdRebuild.Enabled = False
        Me.cmdRebuild.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdRebuild.Location = New System.Drawing.Point(411, 364)
        Me.cmdRebuild.Name = "cmdRebuild"
        Me.cmdRebuild.Size = New System.Drawing.Size(107, 46)
        Me.cmdRebuild.TabIndex = 48
        Me.cmdRebuild.Text = "Optimise Database"
        Me.cmdRebuild.UseVisualStyleBackColor = True
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = False
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(520, 17)
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.btnConnect)
        Me.Panel1.Controls.Add(Me.PictureBox1)
        Me.Panel1.Controls.Add(Me.txtDB)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Controls.Add(Me.txtNewPBOFileSize)
        Me.Panel1.Controls.Add(Me.Label7)
        Me.Panel1.Controls.Add(Me.txtPBOFileSize)
        Me.Panel1.Controls.Add(Me.txtNewPBSFileSize)
        Me.Panel1.Controls.Add(Me.txtPBSFileSize)
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Location = New System.Drawing.Point(25, 38)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(493, 136)
        Me.Panel1.TabIndex = 50
        '
        'ssGenStats
        '
        Me.ssGenStats.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus})
        Me.ssGenStats.Location = New System.Drawing.Point(0, 418)
        Me.ssGenStats.Name = "ssGenStats"
        Me.ssGenStats.Size = New System.Drawing.Size(540, 22)
        Me.ssGenStats.TabIndex = 47
        '
        'Optimise
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.pnlCaption)
        Me.Controls.Add(Me.txtPassWord)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.cmdRebuild)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.ssGenStats)
        Me.Name = "Optimise"
        Me.Size = New System.Drawing.Size(540, 440)
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picCaption, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlCaption.ResumeLayout(False)
        Me.pnlCaption.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ssGenStats.ResumeLayout(False)
        Me.ssGenStats.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbGraphHistory As System.Windows.Forms.ComboBox
    Friend WithEvents cmbGLHistory As System.Windows.Forms.ComboBox
    Friend WithEvents chkUNDO999 As System.Windows.Forms.CheckBox
    Friend WithEvents chk999 As System.Windows.Forms.CheckBox
    Friend WithEvents chkOptimise As System.Windows.Forms.CheckBox
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents chkDueDate As System.Windows.Forms.CheckBox
    Friend WithEvents btnConnect As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents txtDB As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtNewPBOFileSize As System.Windows.Forms.TextBox
    Friend WithEvents lblCaption As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtPBOFileSize As System.Windows.Forms.TextBox
    Friend WithEvents txtNewPBSFileSize As System.Windows.Forms.TextBox
    Friend WithEvents txtPBSFileSize As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents picCaption As System.Windows.Forms.PictureBox
    Friend WithEvents pnlCaption As System.Windows.Forms.Panel
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents txtPassWord As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cmdRebuild As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents ssGenStats As System.Windows.Forms.StatusStrip

End Class
