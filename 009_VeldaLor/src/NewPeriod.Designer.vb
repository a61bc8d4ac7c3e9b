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
        Me.pnlCaption = New System.Windows.Forms.Panel()
        Me.picCaption = New System.Windows.Forms.PictureBox()
        Me.lblCaption = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.chkReIndexDB = New RalreNor.PBSCheckBox()
        Me.prgReIndexDB = New System.Windows.Forms.ProgressBar()
        Me.lblProcess = New System.Windows.Forms.Label()
        Me.txtResize = New System.Windows.Forms.TextBox()
        Me.chkOrderStatistics = New RalreNor.PBSCheckBox()
        Me.chkProductStatistics = New RalreNor.PBSCheckBox()
        Me.chkSupplierStatistics = New RalreNor.PBSCheckBox()
        Me.chkCustomerStatistics = New RalreNor.PBSCheckBox()
        Me.chkCopyDatabase = New RalreNor.PBSCheckBox()
        Me.chkGenerateEOMSummary = New RalreNor.PBSCheckBox()
        Me.prgGenerateEOMSummary = New System.Windows.Forms.ProgressBar()
        Me.prgCopyDatabase = New System.Windows.Forms.ProgressBar()
        Me.prgOrderStatistics = New System.Windows.Forms.ProgressBar()
        Me.prgProductStatistics = New System.Windows.Forms.ProgressBar()
        Me.prgSupplierStatistics = New System.Windows.Forms.ProgressBar()
        Me.prgCustomerStatistics = New System.Windows.Forms.ProgressBar()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnStart = New System.Windows.Forms.Button()
        Me.cmbBackupFolder = New System.Windows.Forms.ComboBox()
        Me.lblBackupFolder = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblUnlockDB = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.lblFinish = New System.Windows.Forms.Label()
        Me.lblStart = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.lblPbsDate = New System.Windows.Forms.Label()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.txtName = New System.Windows.Forms.Label()
        Me.pnlCaption.SuspendLayout()
        CType(Me.picCaption, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlCaption
        '
        Me.pnlCaption.BackColor = System.Drawing.Color.FromArgb(CType(CType(52, Byte), Integer), CType(CType(91, Byte), Integer), CType(CType(140, Byte), Integer))
        Me.pnlCaption.Controls.Add(Me.picCaption)
        Me.pnlCaption.Controls.Add(Me.lblCaption)
        Me.pnlCaption.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlCaption.Location = New System.Drawing.Point(0, 0)
        Me.pnlCaption.Name = "pnlCaption"
        Me.pnlCaption.Size = New System.Drawing.Size(538, 32)
        Me.pnlCaption.TabIndex = 1
        '
        'picCaption
        '
        Me.picCaption.BackColor = System.Drawing.Color.Transparent
        Me.picCaption.Image = CType(resources.GetObject("picCaption.Image"), System.Drawing.Image)
        Me.picCaption.Location = New System.Drawing.Point(4, 3)
        Me.picCaption.Name = "picCaption"
        Me.picCaption.Size = New System.Drawing.Size(24, 24)
        Me.picCaption.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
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
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.chkReIndexDB)
        Me.Panel1.Controls.Add(Me.prgReIndexDB)
        Me.Panel1.Controls.Add(Me.lblProcess)
        Me.Panel1.Controls.Add(Me.txtResize)
        Me.Panel1.Controls.Add(Me.chkOrderStatistics)
        Me.Panel1.Controls.Add(Me.chkProductStatistics)
        Me.Panel1.Controls.Add(Me.chkSupplierStatistics)
        Me.Panel1.Controls.Add(Me.chkCustomerStatistics)
        Me.Panel1.Controls.Add(Me.chkCopyDatabase)
        Me.Panel1.Controls.Add(Me.chkGenerateEOMSummary)
        Me.Panel1.Controls.Add(Me.prgGenerateEOMSummary)
        Me.Panel1.Controls.Add(Me.prgCopyDatabase)
        Me.Panel1.Controls.Add(Me.prgOrderStatistics)
        Me.Panel1.Controls.Add(Me.prgProductStatistics)
        Me.Panel1.Controls.Add(Me.prgSupplierStatistics)
        Me.Panel1.Controls.Add(Me.prgCustomerStatistics)
        Me.Panel1.Location = New System.Drawing.Point(15, 100)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(510, 255)
        Me.Panel1.TabIndex = 2
        '
        'chkReIndexDB
        '
        Me.chkReIndexDB._DataField = Nothing
        Me.chkReIndexDB._DataValue = False
        Me.chkReIndexDB._labelFontName = "Calibri"
        Me.chkReIndexDB._labelFontSize = 10.0!
        Me.chkReIndexDB._labelForeColor = System.Drawing.Color.Gray
        Me.chkReIndexDB._labelText = "ReIndex Database"
        Me.chkReIndexDB.BackColor = System.Drawing.Color.Transparent
        Me.chkReIndexDB.Checked = False
        Me.chkReIndexDB.DisplayOnly = False
        Me.chkReIndexDB.Location = New System.Drawing.Point(24, 216)
        Me.chkReIndexDB.Margin = New System.Windows.Forms.Padding(0)
        Me.chkReIndexDB.Name = "chkReIndexDB"
        Me.chkReIndexDB.Size = New System.Drawing.Size(194, 20)
        Me.chkReIndexDB.TabIndex = 83
        '
        'prgReIndexDB
        '
        Me.prgReIndexDB.Location = New System.Drawing.Point(231, 218)
        Me.prgReIndexDB.Name = "prgReIndexDB"
        Me.prgReIndexDB.Size = New System.Drawing.Size(241, 18)
        Me.prgReIndexDB.TabIndex = 82
        '
        'lblProcess
        '
        Me.lblProcess.BackColor = System.Drawing.Color.FromArgb(CType(CType(185, Byte), Integer), CType(CType(209, Byte), Integer), CType(CType(234, Byte), Integer))
        Me.lblProcess.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblProcess.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblProcess.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProcess.ForeColor = System.Drawing.Color.Black
        Me.lblProcess.Location = New System.Drawing.Point(0, 0)
        Me.lblProcess.Name = "lblProcess"
        Me.lblProcess.Size = New System.Drawing.Size(508, 20)
        Me.lblProcess.TabIndex = 81
        Me.lblProcess.Text = "New Period Process"
        Me.lblProcess.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtResize
        '
        Me.txtResize.BackColor = System.Drawing.Color.Gainsboro
        Me.txtResize.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtResize.Location = New System.Drawing.Point(486, 23)
        Me.txtResize.Name = "txtResize"
        Me.txtResize.Size = New System.Drawing.Size(19, 22)
        Me.txtResize.TabIndex = 78
        Me.txtResize.Visible = False
        '
        'chkOrderStatistics
        '
        Me.chkOrderStatistics._DataField = Nothing
        Me.chkOrderStatistics._DataValue = False
        Me.chkOrderStatistics._labelFontName = "Calibri"
        Me.chkOrderStatistics._labelFontSize = 10.0!
        Me.chkOrderStatistics._labelForeColor = System.Drawing.Color.Black
        Me.chkOrderStatistics._labelText = "Order Statistics"
        Me.chkOrderStatistics.BackColor = System.Drawing.Color.Transparent
        Me.chkOrderStatistics.Checked = False
        Me.chkOrderStatistics.DisplayOnly = False
        Me.chkOrderStatistics.Enabled = False
        Me.chkOrderStatistics.Location = New System.Drawing.Point(24, 184)
        Me.chkOrderStatistics.Margin = New System.Windows.Forms.Padding(0)
        Me.chkOrderStatistics.Name = "chkOrderStatistics"
        Me.chkOrderStatistics.Size = New System.Drawing.Size(194, 20)
        Me.chkOrderStatistics.TabIndex = 80
        '
        'chkProductStatistics
        '
        Me.chkProductStatistics._DataField = Nothing
        Me.chkProductStatistics._DataValue = False
        Me.chkProductStatistics._labelFontName = "Calibri"
        Me.chkProductStatistics._labelFontSize = 10.0!
        Me.chkProductStatistics._labelForeColor = System.Drawing.Color.Black
        Me.chkProductStatistics._labelText = "Product Statistics"
        Me.chkProductStatistics.BackColor = System.Drawing.Color.Transparent
        Me.chkProductStatistics.Checked = False
        Me.chkProductStatistics.DisplayOnly = False
        Me.chkProductStatistics.Enabled = False
        Me.chkProductStatistics.Location = New System.Drawing.Point(24, 151)
        Me.chkProductStatistics.Margin = New System.Windows.Forms.Padding(0)
        Me.chkProductStatistics.Name = "chkProductStatistics"
        Me.chkProductStatistics.Size = New System.Drawing.Size(194, 20)
        Me.chkProductStatistics.TabIndex = 79
        '
        'chkSupplierStatistics
        '
        Me.chkSupplierStatistics._DataField = Nothing
        Me.chkSupplierStatistics._DataValue = False
        Me.chkSupplierStatistics._labelFontName = "Calibri"
        Me.chkSupplierStatistics._labelFontSize = 10.0!
        Me.chkSupplierStatistics._labelForeColor = System.Drawing.Color.Black
        Me.chkSupplierStatistics._labelText = "Supplier Statistics"
        Me.chkSupplierStatistics.BackColor = System.Drawing.Color.Transparent
        Me.chkSupplierStatistics.Checked = False
        Me.chkSupplierStatistics.DisplayOnly = False
        Me.chkSupplierStatistics.Enabled = False
        Me.chkSupplierStatistics.Location = New System.Drawing.Point(24, 118)
        Me.chkSupplierStatistics.Margin = New System.Windows.Forms.Padding(0)
        Me.chkSupplierStatistics.Name = "chkSupplierStatistics"
        Me.chkSupplierStatistics.Size = New System.Drawing.Size(194, 20)
        Me.chkSupplierStatistics.TabIndex = 78
        '
        'chkCustomerStatistics
        '
        Me.chkCustomerStatistics._DataField = Nothing
        Me.chkCustomerStatistics._DataValue = False
        Me.chkCustomerStatistics._labelFontName = "Calibri"
        Me.chkCustomerStatistics._labelFontSize = 10.0!
        Me.chkCustomerStatistics._labelForeColor = System.Drawing.Color.Black
        Me.chkCustomerStatistics._labelText = "Customer Statistics"
        Me.chkCustomerStatistics.BackColor = System.Drawing.Color.Transparent
        Me.chkCustomerStatistics.Checked = False
        Me.chkCustomerStatistics.DisplayOnly = False
        Me.chkCustomerStatistics.Enabled = False
        Me.chkCustomerStatistics.Location = New System.Drawing.Point(24, 86)
        Me.chkCustomerStatistics.Margin = New System.Windows.Forms.Padding(0)
        Me.chkCustomerStatistics.Name = "chkCustomerStatistics"
        Me.chkCustomerStatistics.Size = New System.Drawing.Size(194, 20)
        Me.chkCustomerStatistics.TabIndex = 77
        '
        'chkCopyDatabase
        '
        Me.chkCopyDatabase._DataField = Nothing
        Me.chkCopyDatabase._DataValue = False
        Me.chkCopyDatabase._labelFontName = "Calibri"
        Me.chkCopyDatabase._labelFontSize = 10.0!
        Me.chkCopyDatabase._labelForeColor = System.Drawing.Color.Black
        Me.chkCopyDatabase._labelText = "Copy Database"
        Me.chkCopyDatabase.BackColor = System.Drawing.Color.Transparent
        Me.chkCopyDatabase.Checked = False
        Me.chkCopyDatabase.DisplayOnly = False
        Me.chkCopyDatabase.Enabled = False
        Me.chkCopyDatabase.Location = New System.Drawing.Point(24, 58)
        Me.chkCopyDatabase.Margin = New System.Windows.Forms.Padding(0)
        Me.chkCopyDatabase.Name = "chkCopyDatabase"
        Me.chkCopyDatabase.Size = New System.Drawing.Size(194, 20)
        Me.chkCopyDatabase.TabIndex = 76
        '
        'chkGenerateEOMSummary
        '
        Me.chkGenerateEOMSummary._DataField = Nothing
        Me.chkGenerateEOMSummary._DataValue = False
        Me.chkGenerateEOMSummary._labelFontName = "Calibri"
        Me.chkGenerateEOMSummary._labelFontSize = 10.0!
        Me.chkGenerateEOMSummary._labelForeColor = System.Drawing.Color.Black
        Me.chkGenerateEOMSummary._labelText = "Generate EOM Summary"
        Me.chkGenerateEOMSummary.BackColor = System.Drawing.Color.Transparent
        Me.chkGenerateEOMSummary.Checked = False
        Me.chkGenerateEOMSummary.DisplayOnly = False
        Me.chkGenerateEOMSummary.Enabled = False
        Me.chkGenerateEOMSummary.Location = New System.Drawing.Point(24, 29)
        Me.chkGenerateEOMSummary.Margin = New System.Windows.Forms.Padding(0)
        Me.chkGenerateEOMSummary.Name = "chkGenerateEOMSummary"
        Me.chkGenerateEOMSummary.Size = New System.Drawing.Size(194, 20)
        Me.chkGenerateEOMSummary.TabIndex = 75
        '
        'prgGenerateEOMSummary
        '
        Me.prgGenerateEOMSummary.Enabled = False
        Me.prgGenerateEOMSummary.Location = New System.Drawing.Point(230, 29)
        Me.prgGenerateEOMSummary.Name = "prgGenerateEOMSummary"
        Me.prgGenerateEOMSummary.Size = New System.Drawing.Size(241, 18)
        Me.prgGenerateEOMSummary.TabIndex = 11
        Me.prgGenerateEOMSummary.Tag = ""
        '
        'prgCopyDatabase
        '
        Me.prgCopyDatabase.Location = New System.Drawing.Point(231, 58)
        Me.prgCopyDatabase.Name = "prgCopyDatabase"
        Me.prgCopyDatabase.Size = New System.Drawing.Size(241, 18)
        Me.prgCopyDatabase.TabIndex = 9
        Me.prgCopyDatabase.Tag = ""
        '
        'prgOrderStatistics
        '
        Me.prgOrderStatistics.Location = New System.Drawing.Point(231, 186)
        Me.prgOrderStatistics.Name = "prgOrderStatistics"
        Me.prgOrderStatistics.Size = New System.Drawing.Size(241, 18)
        Me.prgOrderStatistics.TabIndex = 7
        '
        'prgProductStatistics
        '
        Me.prgProductStatistics.Location = New System.Drawing.Point(231, 154)
        Me.prgProductStatistics.Name = "prgProductStatistics"
        Me.prgProductStatistics.Size = New System.Drawing.Size(241, 18)
        Me.prgProductStatistics.TabIndex = 6
        '
        'prgSupplierStatistics
        '
        Me.prgSupplierStatistics.Location = New System.Drawing.Point(231, 120)
        Me.prgSupplierStatistics.Name = "prgSupplierStatistics"
        Me.prgSupplierStatistics.Size = New System.Drawing.Size(241, 18)
        Me.prgSupplierStatistics.TabIndex = 5
        '
        'prgCustomerStatistics
        '
        Me.prgCustomerStatistics.Location = New System.Drawing.Point(231, 88)
        Me.prgCustomerStatistics.Name = "prgCustomerStatistics"
        Me.prgCustomerStatistics.Size = New System.Drawing.Size(241, 18)
        Me.prgCustomerStatistics.TabIndex = 4
        Me.prgCustomerStatistics.Tag = ""
        '
        'btnCancel
        '
        Me.btnCancel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnCancel.Enabled = False
        Me.btnCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.Image = Global.VeldaLor.My.Resources.Resources.delete2_24
        Me.btnCancel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCancel.Location = New System.Drawing.Point(318, 360)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Padding = New System.Windows.Forms.Padding(5)
        Me.btnCancel.Size = New System.Drawing.Size(100, 45)
        Me.btnCancel.TabIndex = 9
        Me.btnCancel.Text = "       Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnStart
        '
        Me.btnStart.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnStart.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnStart.Image = Global.VeldaLor.My.Resources.Resources.check3_24
        Me.btnStart.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnStart.Location = New System.Drawing.Point(424, 360)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Padding = New System.Windows.Forms.Padding(5)
        Me.btnStart.Size = New System.Drawing.Size(100, 45)
        Me.btnStart.TabIndex = 8
        Me.btnStart.Text = "     Start"
        Me.btnStart.UseVisualStyleBackColor = True
        '
        'cmbBackupFolder
        '
        Me.cmbBackupFolder.Enabled = False
        Me.cmbBackupFolder.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbBackupFolder.ForeColor = System.Drawing.Color.Black
        Me.cmbBackupFolder.FormattingEnabled = True
        Me.cmbBackupFolder.Location = New System.Drawing.Point(120, 69)
        Me.cmbBackupFolder.Name = "cmbBackupFolder"
        Me.cmbBackupFolder.Size = New System.Drawing.Size(124, 24)
        Me.cmbBackupFolder.TabIndex = 11
        '
        'lblBackupFolder
        '
        Me.lblBackupFolder.AutoSize = True
        Me.lblBackupFolder.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.95!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBackupFolder.ForeColor = System.Drawing.Color.Black
        Me.lblBackupFolder.Location = New System.Drawing.Point(15, 72)
        Me.lblBackupFolder.Name = "lblBackupFolder"
        Me.lblBackupFolder.Size = New System.Drawing.Size(99, 17)
        Me.lblBackupFolder.TabIndex = 12
        Me.lblBackupFolder.Text = "Backup Folder"
        '
        'txtPassword
        '
        Me.txtPassword.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPassword.Location = New System.Drawing.Point(424, 71)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(100, 22)
        Me.txtPassword.TabIndex = 14
        Me.txtPassword.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Gainsboro
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.95!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(276, 70)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(142, 23)
        Me.Label1.TabIndex = 15
        Me.Label1.Text = "Enter: 'NEWPERIOD'"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblUnlockDB
        '
        Me.lblUnlockDB.AutoSize = True
        Me.lblUnlockDB.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblUnlockDB.Enabled = False
        Me.lblUnlockDB.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUnlockDB.ForeColor = System.Drawing.Color.MidnightBlue
        Me.lblUnlockDB.Location = New System.Drawing.Point(176, 376)
        Me.lblUnlockDB.Name = "lblUnlockDB"
        Me.lblUnlockDB.Size = New System.Drawing.Size(76, 16)
        Me.lblUnlockDB.TabIndex = 65
        Me.lblUnlockDB.Text = "UnLock DB"
        '
        'lblFinish
        '
        Me.lblFinish.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblFinish.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFinish.Location = New System.Drawing.Point(84, 391)
        Me.lblFinish.Name = "lblFinish"
        Me.lblFinish.Size = New System.Drawing.Size(66, 20)
        Me.lblFinish.TabIndex = 69
        Me.lblFinish.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblStart
        '
        Me.lblStart.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStart.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStart.Location = New System.Drawing.Point(84, 363)
        Me.lblStart.Name = "lblStart"
        Me.lblStart.Size = New System.Drawing.Size(66, 20)
        Me.lblStart.TabIndex = 68
        Me.lblStart.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(20, 391)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(43, 16)
        Me.Label8.TabIndex = 67
        Me.Label8.Text = "Finish"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(20, 363)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(35, 16)
        Me.Label7.TabIndex = 66
        Me.Label7.Text = "Start"
        '
        'lblPbsDate
        '
        Me.lblPbsDate.BackColor = System.Drawing.Color.White
        Me.lblPbsDate.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblPbsDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.95!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPbsDate.Location = New System.Drawing.Point(424, 39)
        Me.lblPbsDate.Name = "lblPbsDate"
        Me.lblPbsDate.Size = New System.Drawing.Size(100, 20)
        Me.lblPbsDate.TabIndex = 74
        Me.lblPbsDate.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblStatus
        '
        Me.lblStatus.BackColor = System.Drawing.Color.LightGray
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.ForeColor = System.Drawing.Color.Black
        Me.lblStatus.Location = New System.Drawing.Point(0, 420)
        Me.lblStatus.Margin = New System.Windows.Forms.Padding(2)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(538, 18)
        Me.lblStatus.TabIndex = 76
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtName
        '
        Me.txtName.BackColor = System.Drawing.Color.White
        Me.txtName.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtName.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.95!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtName.Location = New System.Drawing.Point(18, 39)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(383, 20)
        Me.txtName.TabIndex = 77
        Me.txtName.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'NewPeriod
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.BackColor = System.Drawing.Color.Gainsboro
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.lblPbsDate)
        Me.Controls.Add(Me.lblFinish)
        Me.Controls.Add(Me.lblStart)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.lblUnlockDB)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.lblBackupFolder)
        Me.Controls.Add(Me.cmbBackupFolder)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnStart)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.pnlCaption)
        Me.Name = "NewPeriod"
        Me.Size = New System.Drawing.Size(538, 438)
        Me.pnlCaption.ResumeLayout(False)
        Me.pnlCaption.PerformLayout()
        CType(Me.picCaption, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents pnlCaption As System.Windows.Forms.Panel
    Friend WithEvents picCaption As System.Windows.Forms.PictureBox
    Friend WithEvents lblCaption As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents prgOrderStatistics As System.Windows.Forms.ProgressBar
    Friend WithEvents prgProductStatistics As System.Windows.Forms.ProgressBar
    Friend WithEvents prgSupplierStatistics As System.Windows.Forms.ProgressBar
    Friend WithEvents prgCustomerStatistics As System.Windows.Forms.ProgressBar
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnStart As System.Windows.Forms.Button
    Friend WithEvents cmbBackupFolder As System.Windows.Forms.ComboBox
    Friend WithEvents lblBackupFolder As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblUnlockDB As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents prgCopyDatabase As System.Windows.Forms.ProgressBar
    Friend WithEvents prgGenerateEOMSummary As System.Windows.Forms.ProgressBar
    Friend WithEvents lblFinish As System.Windows.Forms.Label
    Friend WithEvents lblStart As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents lblPbsDate As System.Windows.Forms.Label
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents chkOrderStatistics As RalreNor.PBSCheckBox
    Friend WithEvents chkProductStatistics As RalreNor.PBSCheckBox
    Friend WithEvents chkSupplierStatistics As RalreNor.PBSCheckBox
    Friend WithEvents chkCustomerStatistics As RalreNor.PBSCheckBox
    Friend WithEvents chkCopyDatabase As RalreNor.PBSCheckBox
    Friend WithEvents chkGenerateEOMSummary As RalreNor.PBSCheckBox
    Friend WithEvents txtName As System.Windows.Forms.Label
    Friend WithEvents txtResize As System.Windows.Forms.TextBox
    Friend WithEvents lblProcess As System.Windows.Forms.Label
    Friend WithEvents chkReIndexDB As RalreNor.PBSCheckBox
    Friend WithEvents prgReIndexDB As System.Windows.Forms.ProgressBar
End Class
