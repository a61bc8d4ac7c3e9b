<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class NewPeriod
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(NewPeriod))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblPbsDate = New System.Windows.Forms.Label()
        Me.lblBackupFolder = New System.Windows.Forms.Label()
        Me.cmbBackupFolder = New System.Windows.Forms.ComboBox()
        Me.prgOrderStatistics = New System.Windows.Forms.ProgressBar()
        Me.prgProductStatistics = New System.Windows.Forms.ProgressBar()
        Me.prgSupplierStatistics = New System.Windows.Forms.ProgressBar()
        Me.prgCustomerStatistics = New System.Windows.Forms.ProgressBar()
        Me.chkOrderStatistics = New System.Windows.Forms.CheckBox()
        Me.chkSupplierStatistics = New System.Windows.Forms.CheckBox()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ssGenStats = New System.Windows.Forms.StatusStrip()
        Me.btnStart = New System.Windows.Forms.Button()
        Me.chkProductStatistics = New System.Windows.Forms.CheckBox()
        Me.chkCustomerStatistics = New System.Windows.Forms.CheckBox()
        Me.txtPwd = New System.Windows.Forms.TextBox()
        Me.picCaption = New System.Windows.Forms.PictureBox()
        Me.lblCaption = New System.Windows.Forms.Label()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.pnlCaption = New System.Windows.Forms.Panel()
        Me.pnlDuration = New System.Windows.Forms.Panel()
        Me.lblFinish = New System.Windows.Forms.Label()
        Me.lblStart = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ssGenStats.SuspendLayout()
        CType(Me.picCaption, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.pnlCaption.SuspendLayout()
        Me.pnlDuration.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.95!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.DimGray
        Me.Label1.Location = New System.Drawing.Point(15, 90)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(142, 23)
        Me.Label1.TabIndex = 25
        Me.Label1.Text = "Enter NEWPERIOD"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblPbsDate
        '
        Me.lblPbsDate.BackColor = System.Drawing.Color.White
        Me.lblPbsDate.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblPbsDate.Enabled = False
        Me.lblPbsDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.95!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPbsDate.Location = New System.Drawing.Point(424, 50)
        Me.lblPbsDate.Name = "lblPbsDate"
        Me.lblPbsDate.Size = New System.Drawing.Size(100, 23)
        Me.lblPbsDate.TabIndex = 23
        Me.lblPbsDate.Text = "30/06/2016"
        Me.lblPbsDate.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblBackupFolder
        '
        Me.lblBackupFolder.AutoSize = True
        Me.lblBackupFolder.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.95!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBackupFolder.ForeColor = System.Drawing.Color.DimGray
        Me.lblBackupFolder.Location = New System.Drawing.Point(15, 57)
        Me.lblBackupFolder.Name = "lblBackupFolder"
        Me.lblBackupFolder.Size = New System.Drawing.Size(99, 17)
        Me.lblBackupFolder.TabIndex = 22
        Me.lblBackupFolder.Text = "Backup Folder"
        '
        'cmbBackupFolder
        '
        Me.cmbBackupFolder.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbBackupFolder.FormattingEnabled = True
        Me.cmbBackupFolder.Location = New System.Drawing.Point(163, 50)
        Me.cmbBackupFolder.Name = "cmbBackupFolder"
        Me.cmbBackupFolder.Size = New System.Drawing.Size(124, 24)
        Me.cmbBackupFolder.TabIndex = 21
        '
        'prgOrderStatistics
        '
        Me.prgOrderStatistics.Location = New System.Drawing.Point(231, 146)
        Me.prgOrderStatistics.Name = "prgOrderStatistics"
        Me.prgOrderStatistics.Size = New System.Drawing.Size(241, 23)
        Me.prgOrderStatistics.TabIndex = 7
        '
        'prgProductStatistics
        '
        Me.prgProductStatistics.Location = New System.Drawing.Point(231, 102)
        Me.prgProductStatistics.Name = "prgProductStatistics"
        Me.prgProductStatistics.Size = New System.Drawing.Size(241, 23)
        Me.prgProductStatistics.TabIndex = 6
        '
        'prgSupplierStatistics
        '
        Me.prgSupplierStatistics.Location = New System.Drawing.Point(231, 58)
        Me.prgSupplierStatistics.Name = "prgSupplierStatistics"
        Me.prgSupplierStatistics.Size = New System.Drawing.Size(241, 23)
        Me.prgSupplierStatistics.TabIndex = 5
        '
        'prgCustomerStatistics
        '
        Me.prgCustomerStatistics.Location = New System.Drawing.Point(231, 14)
        Me.prgCustomerStatistics.Name = "prgCustomerStatistics"
        Me.prgCustomerStatistics.Size = New System.Drawing.Size(241, 23)
        Me.prgCustomerStatistics.TabIndex = 4
        Me.prgCustomerStatistics.Tag = ""
        '
        'chkOrderStatistics
        '
        Me.chkOrderStatistics.AutoSize = True
        Me.chkOrderStatistics.Checked = True
        Me.chkOrderStatistics.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkOrderStatistics.Cursor = System.Windows.Forms.Cursors.Hand
        Me.chkOrderStatistics.Enabled = False
        Me.chkOrderStatistics.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkOrderStatistics.Location = New System.Drawing.Point(24, 145)
        Me.chkOrderStatistics.Name = "chkOrderStatistics"
        Me.chkOrderStatistics.Size = New System.Drawing.Size(117, 20)
        Me.chkOrderStatistics.TabIndex = 3
        Me.chkOrderStatistics.Text = "Order Statistics"
        Me.chkOrderStatistics.UseVisualStyleBackColor = True
        '
        'chkSupplierStatistics
        '
        Me.chkSupplierStatistics.AutoSize = True
        Me.chkSupplierStatistics.Checked = True
        Me.chkSupplierStatistics.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSupplierStatistics.Cursor = System.Windows.Forms.Cursors.Hand
        Me.chkSupplierStatistics.Enabled = False
        Me.chkSupplierStatistics.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkSupplierStatistics.Location = New System.Drawing.Point(24, 59)
        Me.chkSupplierStatistics.Name = "chkSupplierStatistics"
        Me.chkSupplierStatistics.Size = New System.Drawing.Size(133, 20)
        Me.chkSupplierStatistics.TabIndex = 2
        Me.chkSupplierStatistics.Text = "Supplier Statistics"
        Me.chkSupplierStatistics.UseVisualStyleBackColor = True
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = False
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(520, 17)
        '
        'ssGenStats
        '
        Me.ssGenStats.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus})
        Me.ssGenStats.Location = New System.Drawing.Point(0, 418)
        Me.ssGenStats.Name = "ssGenStats"
        Me.ssGenStats.Size = New System.Drawing.Size(540, 22)
        Me.ssGenStats.TabIndex = 20
        '
        'btnStart
        '
        Me.btnStart.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnStart.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnStart.Image = My.Resources.Resources.check3_24
        Me.btnStart.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnStart.Location = New System.Drawing.Point(424, 360)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Padding = New System.Windows.Forms.Padding(5)
        Me.btnStart.Size = New System.Drawing.Size(100, 45)
        Me.btnStart.TabIndex = 18
        Me.btnStart.Text = "     Start"
        Me.btnStart.UseVisualStyleBackColor = True
        '
        'chkProductStatistics
        '
        Me.chkProductStatistics.AutoSize = True
        Me.chkProductStatistics.Checked = True
        Me.chkProductStatistics.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkProductStatistics.Cursor = System.Windows.Forms.Cursors.Hand
        Me.chkProductStatistics.Enabled = False
        Me.chkProductStatistics.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkProductStatistics.Location = New System.Drawing.Point(24, 102)
        Me.chkProductStatistics.Name = "chkProductStatistics"
        Me.chkProductStatistics.Size = New System.Drawing.Size(129, 20)
        Me.chkProductStatistics.TabIndex = 1
        Me.chkProductStatistics.Text = "Product Statistics"
        Me.chkProductStatistics.UseVisualStyleBackColor = True
        '
        'chkCustomerStatistics
        '
        Me.chkCustomerStatistics.AutoSize = True
        Me.chkCustomerStatistics.Checked = True
        Me.chkCustomerStatistics.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCustomerStatistics.Cursor = System.Windows.Forms.Cursors.Hand
        Me.chkCustomerStatistics.Enabled = False
        Me.chkCustomerStatistics.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkCustomerStatistics.Location = New System.Drawing.Point(24, 16)
        Me.chkCustomerStatistics.Name = "chkCustomerStatistics"
        Me.chkCustomerStatistics.Size = New System.Drawing.Size(140, 20)
        Me.chkCustomerStatistics.TabIndex = 0
        Me.chkCustomerStatistics.Text = "Customer Statistics"
        Me.chkCustomerStatistics.UseVisualStyleBackColor = True
        '
        'txtPwd
        '
        Me.txtPwd.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtPwd.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPwd.Location = New System.Drawing.Point(163, 91)
        Me.txtPwd.Name = "txtPwd"
        Me.txtPwd.Size = New System.Drawing.Size(100, 22)
        Me.txtPwd.TabIndex = 24
        Me.txtPwd.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'picCaption
        '
        Me.picCaption.BackColor = System.Drawing.Color.Transparent
        Me.picCaption.Image = CType(resources.GetObject("picCaption.Image"), System.Drawing.Image)
        Me.picCaption.Location = New System.Drawing.Point(4, 3)
        Me.picCaption.Name = "picCaption"
        Me.picCaption.Size = New System.Drawing.Size(24, 24)
        Me.picCaption.TabIndex = 1
        Me.picCaption.TabStop = False
        '
        'lblCaption
        '
        Me.lblCaption.AutoSize = True
        Me.lblCaption.BackColor = System.Drawing.Color.Transparent
        Me.lblCaption.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCaption.ForeColor = System.Drawing.Color.Silver
        Me.lblCaption.Location = New System.Drawing.Point(35, 6)
        Me.lblCaption.Name = "lblCaption"
        Me.lblCaption.Size = New System.Drawing.Size(89, 20)
        Me.lblCaption.TabIndex = 0
        Me.lblCaption.Text = "New Period"
        '
        'btnCancel
        '
        Me.btnCancel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnCancel.Enabled = False
        Me.btnCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.Image = My.Resources.Resources.delete2_24
        Me.btnCancel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCancel.Location = New System.Drawing.Point(318, 360)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Padding = New System.Windows.Forms.Padding(5)
        Me.btnCancel.Size = New System.Drawing.Size(100, 45)
        Me.btnCancel.TabIndex = 19
        Me.btnCancel.Text = "       Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.prgOrderStatistics)
        Me.Panel1.Controls.Add(Me.prgProductStatistics)
        Me.Panel1.Controls.Add(Me.prgSupplierStatistics)
        Me.Panel1.Controls.Add(Me.prgCustomerStatistics)
        Me.Panel1.Controls.Add(Me.chkOrderStatistics)
        Me.Panel1.Controls.Add(Me.chkSupplierStatistics)
        Me.Panel1.Controls.Add(Me.chkProductStatistics)
        Me.Panel1.Controls.Add(Me.chkCustomerStatistics)
        Me.Panel1.Location = New System.Drawing.Point(15, 125)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(510, 203)
        Me.Panel1.TabIndex = 17
        '
        'pnlCaption
        '
        Me.pnlCaption.BackgroundImage = My.Resources.Resources.Menu_DarkBlue
        Me.pnlCaption.Controls.Add(Me.picCaption)
        Me.pnlCaption.Controls.Add(Me.lblCaption)
        Me.pnlCaption.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlCaption.Location = New System.Drawing.Point(0, 0)
        Me.pnlCaption.Name = "pnlCaption"
        Me.pnlCaption.Size = New System.Drawing.Size(540, 32)
        Me.pnlCaption.TabIndex = 16
        '
        'pnlDuration
        '
        Me.pnlDuration.Controls.Add(Me.lblFinish)
        Me.pnlDuration.Controls.Add(Me.lblStart)
        Me.pnlDuration.Controls.Add(Me.Label8)
        Me.pnlDuration.Controls.Add(Me.Label7)
        Me.pnlDuration.Location = New System.Drawing.Point(15, 338)
        Me.pnlDuration.Name = "pnlDuration"
        Me.pnlDuration.Size = New System.Drawing.Size(206, 65)
        Me.pnlDuration.TabIndex = 26
        '
        'lblFinish
        '
        Me.lblFinish.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblFinish.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFinish.Location = New System.Drawing.Point(91, 39)
        Me.lblFinish.Name = "lblFinish"
        Me.lblFinish.Size = New System.Drawing.Size(78, 18)
        Me.lblFinish.TabIndex = 56
        Me.lblFinish.Text = "14:05 pm"
        Me.lblFinish.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblStart
        '
        Me.lblStart.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStart.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStart.Location = New System.Drawing.Point(91, 9)
        Me.lblStart.Name = "lblStart"
        Me.lblStart.Size = New System.Drawing.Size(78, 18)
        Me.lblStart.TabIndex = 55
        Me.lblStart.Text = "14:02 pm"
        Me.lblStart.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(12, 39)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(43, 16)
        Me.Label8.TabIndex = 54
        Me.Label8.Text = "Finish"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(12, 9)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(35, 16)
        Me.Label7.TabIndex = 53
        Me.Label7.Text = "Start"
        '
        'Timer1
        '
        '
        'NewPeriod
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.pnlDuration)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblPbsDate)
        Me.Controls.Add(Me.lblBackupFolder)
        Me.Controls.Add(Me.cmbBackupFolder)
        Me.Controls.Add(Me.ssGenStats)
        Me.Controls.Add(Me.btnStart)
        Me.Controls.Add(Me.txtPwd)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.pnlCaption)
        Me.Name = "NewPeriod"
        Me.Size = New System.Drawing.Size(540, 440)
        Me.ssGenStats.ResumeLayout(False)
        Me.ssGenStats.PerformLayout()
        CType(Me.picCaption, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.pnlCaption.ResumeLayout(False)
        Me.pnlCaption.PerformLayout()
        Me.pnlDuration.ResumeLayout(False)
        Me.pnlDuration.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblPbsDate As System.Windows.Forms.Label
    Friend WithEvents lblBackupFolder As System.Windows.Forms.Label
    Friend WithEvents cmbBackupFolder As System.Windows.Forms.ComboBox
    Friend WithEvents prgOrderStatistics As System.Windows.Forms.ProgressBar
    Friend WithEvents prgProductStatistics As System.Windows.Forms.ProgressBar
    Friend WithEvents prgSupplierStatistics As System.Windows.Forms.ProgressBar
    Friend WithEvents prgCustomerStatistics As System.Windows.Forms.ProgressBar
    Friend WithEvents chkOrderStatistics As System.Windows.Forms.CheckBox
    Friend WithEvents chkSupplierStatistics As System.Windows.Forms.CheckBox
    Friend WithEvents lblStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ssGenStats As System.Windows.Forms.StatusStrip
    Friend WithEvents btnStart As System.Windows.Forms.Button
    Friend WithEvents chkProductStatistics As System.Windows.Forms.CheckBox
    Friend WithEvents chkCustomerStatistics As System.Windows.Forms.CheckBox
    Friend WithEvents txtPwd As System.Windows.Forms.TextBox
    Friend WithEvents picCaption As System.Windows.Forms.PictureBox
    Friend WithEvents lblCaption As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents pnlCaption As System.Windows.Forms.Panel
    Friend WithEvents pnlDuration As System.Windows.Forms.Panel
    Friend WithEvents lblFinish As System.Windows.Forms.Label
    Friend WithEvents lblStart As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer

End Class
