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
        Me.txtPassWord = New System.Windows.Forms.TextBox()
        Me.cmdRebuild = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.pnlCaption = New System.Windows.Forms.Panel()
        Me.picCaption = New System.Windows.Forms.PictureBox()
        Me.lblCaption = New System.Windows.Forms.Label()
        Me.pnlConnect = New System.Windows.Forms.Panel()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtName = New System.Windows.Forms.Label()
        Me.lblPbsDate = New System.Windows.Forms.Label()
        Me.txtResize = New System.Windows.Forms.TextBox()
        Me.txtFinishTime = New System.Windows.Forms.Label()
        Me.txtStartTime = New System.Windows.Forms.Label()
        Me.txtPBOFileSize = New System.Windows.Forms.Label()
        Me.txtNewPBOFileSize = New System.Windows.Forms.Label()
        Me.txtNewPBSFileSize = New System.Windows.Forms.Label()
        Me.txtPBSFileSize = New System.Windows.Forms.Label()
        Me.txtDB = New System.Windows.Forms.Label()
        Me.txtServerIP = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.btnConnect = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.pnlOptions = New System.Windows.Forms.Panel()
        Me.chkRemoveInactiveProducts = New RalreNor.PBSCheckBox()
        Me.lblUnlockDB = New System.Windows.Forms.Label()
        Me.cmbDBVersion = New System.Windows.Forms.ComboBox()
        Me.chk40 = New RalreNor.PBSCheckBox()
        Me.chk35 = New RalreNor.PBSCheckBox()
        Me.chkStat24 = New RalreNor.PBSCheckBox()
        Me.chkYearHistoryActivated = New RalreNor.PBSCheckBox()
        Me.cmbFileHistory = New System.Windows.Forms.ComboBox()
        Me.chk25 = New RalreNor.PBSCheckBox()
        Me.chkReIndexDB = New RalreNor.PBSCheckBox()
        Me.chk999 = New RalreNor.PBSCheckBox()
        Me.chkOptimise = New RalreNor.PBSCheckBox()
        Me.cmdReIndex = New System.Windows.Forms.Button()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.prgOptimise = New System.Windows.Forms.ProgressBar()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblAnalysisFile = New System.Windows.Forms.Label()
        Me.pnlCaption.SuspendLayout()
        CType(Me.picCaption, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlConnect.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlOptions.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtPassWord
        '
        Me.txtPassWord.Enabled = False
        Me.txtPassWord.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPassWord.Location = New System.Drawing.Point(170, 465)
        Me.txtPassWord.Margin = New System.Windows.Forms.Padding(4)
        Me.txtPassWord.Name = "txtPassWord"
        Me.txtPassWord.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassWord.Size = New System.Drawing.Size(113, 26)
        Me.txtPassWord.TabIndex = 0
        '
        'cmdRebuild
        '
        Me.cmdRebuild.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdRebuild.Enabled = False
        Me.cmdRebuild.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdRebuild.Location = New System.Drawing.Point(512, 442)
        Me.cmdRebuild.Margin = New System.Windows.Forms.Padding(4)
        Me.cmdRebuild.Name = "cmdRebuild"
        Me.cmdRebuild.Size = New System.Drawing.Size(134, 58)
        Me.cmdRebuild.TabIndex = 19
        Me.cmdRebuild.Text = "Optimise Database"
        Me.cmdRebuild.UseVisualStyleBackColor = True
        '
        'Timer1
        '
        '
        'pnlCaption
        '
        Me.pnlCaption.AutoSize = True
        Me.pnlCaption.BackColor = System.Drawing.Color.FromArgb(CType(CType(52, Byte), Integer), CType(CType(91, Byte), Integer), CType(CType(140, Byte), Integer))
        Me.pnlCaption.Controls.Add(Me.picCaption)
        Me.pnlCaption.Controls.Add(Me.lblCaption)
        Me.pnlCaption.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlCaption.ForeColor = System.Drawing.Color.Silver
        Me.pnlCaption.Location = New System.Drawing.Point(0, 0)
        Me.pnlCaption.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlCaption.Name = "pnlCaption"
        Me.pnlCaption.Size = New System.Drawing.Size(672, 38)
        Me.pnlCaption.TabIndex = 1
        '
        'picCaption
        '
        Me.picCaption.BackColor = System.Drawing.Color.Transparent
        Me.picCaption.Image = CType(resources.GetObject("picCaption.Image"), System.Drawing.Image)
        Me.picCaption.Location = New System.Drawing.Point(5, 4)
        Me.picCaption.Margin = New System.Windows.Forms.Padding(4)
        Me.picCaption.Name = "picCaption"
        Me.picCaption.Size = New System.Drawing.Size(30, 30)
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
        Me.lblCaption.Location = New System.Drawing.Point(44, 8)
        Me.lblCaption.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCaption.Name = "lblCaption"
        Me.lblCaption.Size = New System.Drawing.Size(178, 25)
        Me.lblCaption.TabIndex = 0
        Me.lblCaption.Text = "Optimise Database"
        '
        'pnlConnect
        '
        Me.pnlConnect.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlConnect.Controls.Add(Me.Label10)
        Me.pnlConnect.Controls.Add(Me.txtName)
        Me.pnlConnect.Controls.Add(Me.lblPbsDate)
        Me.pnlConnect.Controls.Add(Me.txtResize)
        Me.pnlConnect.Controls.Add(Me.txtFinishTime)
        Me.pnlConnect.Controls.Add(Me.txtStartTime)
        Me.pnlConnect.Controls.Add(Me.txtPBOFileSize)
        Me.pnlConnect.Controls.Add(Me.txtNewPBOFileSize)
        Me.pnlConnect.Controls.Add(Me.txtNewPBSFileSize)
        Me.pnlConnect.Controls.Add(Me.txtPBSFileSize)
        Me.pnlConnect.Controls.Add(Me.txtDB)
        Me.pnlConnect.Controls.Add(Me.txtServerIP)
        Me.pnlConnect.Controls.Add(Me.Label8)
        Me.pnlConnect.Controls.Add(Me.Label9)
        Me.pnlConnect.Controls.Add(Me.Label4)
        Me.pnlConnect.Controls.Add(Me.btnConnect)
        Me.pnlConnect.Controls.Add(Me.PictureBox1)
        Me.pnlConnect.Controls.Add(Me.Label2)
        Me.pnlConnect.Controls.Add(Me.Label7)
        Me.pnlConnect.Controls.Add(Me.Label3)
        Me.pnlConnect.Location = New System.Drawing.Point(31, 48)
        Me.pnlConnect.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlConnect.Name = "pnlConnect"
        Me.pnlConnect.Size = New System.Drawing.Size(616, 192)
        Me.pnlConnect.TabIndex = 43
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(31, 86)
        Me.Label10.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(53, 20)
        Me.Label10.TabIndex = 78
        Me.Label10.Text = "Name"
        '
        'txtName
        '
        Me.txtName.BackColor = System.Drawing.Color.Gainsboro
        Me.txtName.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtName.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtName.Location = New System.Drawing.Point(122, 81)
        Me.txtName.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(331, 28)
        Me.txtName.TabIndex = 77
        Me.txtName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblPbsDate
        '
        Me.lblPbsDate.BackColor = System.Drawing.Color.Gainsboro
        Me.lblPbsDate.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblPbsDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.95!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPbsDate.Location = New System.Drawing.Point(461, 81)
        Me.lblPbsDate.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPbsDate.Name = "lblPbsDate"
        Me.lblPbsDate.Size = New System.Drawing.Size(125, 28)
        Me.lblPbsDate.TabIndex = 76
        Me.lblPbsDate.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtResize
        '
        Me.txtResize.BackColor = System.Drawing.Color.Gainsboro
        Me.txtResize.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtResize.Location = New System.Drawing.Point(589, 140)
        Me.txtResize.Margin = New System.Windows.Forms.Padding(4)
        Me.txtResize.Name = "txtResize"
        Me.txtResize.Size = New System.Drawing.Size(23, 26)
        Me.txtResize.TabIndex = 47
        Me.txtResize.Visible = False
        '
        'txtFinishTime
        '
        Me.txtFinishTime.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtFinishTime.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFinishTime.Location = New System.Drawing.Point(498, 152)
        Me.txtFinishTime.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtFinishTime.Name = "txtFinishTime"
        Me.txtFinishTime.Size = New System.Drawing.Size(78, 26)
        Me.txtFinishTime.TabIndex = 75
        '
        'txtStartTime
        '
        Me.txtStartTime.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtStartTime.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtStartTime.Location = New System.Drawing.Point(498, 119)
        Me.txtStartTime.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtStartTime.Name = "txtStartTime"
        Me.txtStartTime.Size = New System.Drawing.Size(78, 26)
        Me.txtStartTime.TabIndex = 74
        '
        'txtPBOFileSize
        '
        Me.txtPBOFileSize.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtPBOFileSize.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPBOFileSize.Location = New System.Drawing.Point(122, 155)
        Me.txtPBOFileSize.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtPBOFileSize.Name = "txtPBOFileSize"
        Me.txtPBOFileSize.Size = New System.Drawing.Size(145, 26)
        Me.txtPBOFileSize.TabIndex = 73
        '
        'txtNewPBOFileSize
        '
        Me.txtNewPBOFileSize.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtNewPBOFileSize.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtNewPBOFileSize.Location = New System.Drawing.Point(276, 155)
        Me.txtNewPBOFileSize.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtNewPBOFileSize.Name = "txtNewPBOFileSize"
        Me.txtNewPBOFileSize.Size = New System.Drawing.Size(145, 26)
        Me.txtNewPBOFileSize.TabIndex = 72
        '
        'txtNewPBSFileSize
        '
        Me.txtNewPBSFileSize.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtNewPBSFileSize.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtNewPBSFileSize.Location = New System.Drawing.Point(276, 121)
        Me.txtNewPBSFileSize.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtNewPBSFileSize.Name = "txtNewPBSFileSize"
        Me.txtNewPBSFileSize.Size = New System.Drawing.Size(145, 26)
        Me.txtNewPBSFileSize.TabIndex = 71
        '
        'txtPBSFileSize
        '
        Me.txtPBSFileSize.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtPBSFileSize.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPBSFileSize.Location = New System.Drawing.Point(122, 121)
        Me.txtPBSFileSize.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtPBSFileSize.Name = "txtPBSFileSize"
        Me.txtPBSFileSize.Size = New System.Drawing.Size(145, 26)
        Me.txtPBSFileSize.TabIndex = 48
        '
        'txtDB
        '
        Me.txtDB.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtDB.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDB.Location = New System.Drawing.Point(122, 39)
        Me.txtDB.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtDB.Name = "txtDB"
        Me.txtDB.Size = New System.Drawing.Size(299, 26)
        Me.txtDB.TabIndex = 70
        '
        'txtServerIP
        '
        Me.txtServerIP.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtServerIP.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtServerIP.Location = New System.Drawing.Point(122, 6)
        Me.txtServerIP.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtServerIP.Name = "txtServerIP"
        Me.txtServerIP.Size = New System.Drawing.Size(299, 26)
        Me.txtServerIP.TabIndex = 47
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(439, 156)
        Me.Label8.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(54, 20)
        Me.Label8.TabIndex = 69
        Me.Label8.Text = "Finish"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(439, 122)
        Me.Label9.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(45, 20)
        Me.Label9.TabIndex = 68
        Me.Label9.Text = "Start"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(31, 14)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(78, 20)
        Me.Label4.TabIndex = 56
        Me.Label4.Text = "Server IP"
        '
        'btnConnect
        '
        Me.btnConnect.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnConnect.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnConnect.Location = New System.Drawing.Point(442, 16)
        Me.btnConnect.Margin = New System.Windows.Forms.Padding(4)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(94, 46)
        Me.btnConnect.TabIndex = 0
        Me.btnConnect.Text = "Connect"
        Me.btnConnect.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(549, 16)
        Me.PictureBox1.Margin = New System.Windows.Forms.Padding(4)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(41, 46)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 51
        Me.PictureBox1.TabStop = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(30, 45)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(86, 20)
        Me.Label2.TabIndex = 49
        Me.Label2.Text = "DB Folder"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(30, 159)
        Me.Label7.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(45, 20)
        Me.Label7.TabIndex = 47
        Me.Label7.Text = "PBO"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(30, 124)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(43, 20)
        Me.Label3.TabIndex = 43
        Me.Label3.Text = "PBS"
        '
        'pnlOptions
        '
        Me.pnlOptions.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlOptions.Controls.Add(Me.chkRemoveInactiveProducts)
        Me.pnlOptions.Controls.Add(Me.lblUnlockDB)
        Me.pnlOptions.Controls.Add(Me.cmbDBVersion)
        Me.pnlOptions.Controls.Add(Me.chk40)
        Me.pnlOptions.Controls.Add(Me.chk35)
        Me.pnlOptions.Controls.Add(Me.chkStat24)
        Me.pnlOptions.Controls.Add(Me.chkYearHistoryActivated)
        Me.pnlOptions.Controls.Add(Me.cmbFileHistory)
        Me.pnlOptions.Controls.Add(Me.chk25)
        Me.pnlOptions.Controls.Add(Me.chkReIndexDB)
        Me.pnlOptions.Controls.Add(Me.chk999)
        Me.pnlOptions.Controls.Add(Me.chkOptimise)
        Me.pnlOptions.Location = New System.Drawing.Point(30, 246)
        Me.pnlOptions.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlOptions.Name = "pnlOptions"
        Me.pnlOptions.Size = New System.Drawing.Size(616, 191)
        Me.pnlOptions.TabIndex = 44
        '
        'chkRemoveInactiveProducts
        '
        Me.chkRemoveInactiveProducts._DataField = Nothing
        Me.chkRemoveInactiveProducts._DataValue = False
        Me.chkRemoveInactiveProducts._labelFontName = "Calibri"
        Me.chkRemoveInactiveProducts._labelFontSize = 10.0!
        Me.chkRemoveInactiveProducts._labelForeColor = System.Drawing.Color.Black
        Me.chkRemoveInactiveProducts._labelText = "Remove Inactive Products"
        Me.chkRemoveInactiveProducts.BackColor = System.Drawing.Color.Transparent
        Me.chkRemoveInactiveProducts.Checked = False
        Me.chkRemoveInactiveProducts.DisplayOnly = False
        Me.chkRemoveInactiveProducts.Location = New System.Drawing.Point(39, 108)
        Me.chkRemoveInactiveProducts.Margin = New System.Windows.Forms.Padding(0)
        Me.chkRemoveInactiveProducts.Name = "chkRemoveInactiveProducts"
        Me.chkRemoveInactiveProducts.Size = New System.Drawing.Size(230, 25)
        Me.chkRemoveInactiveProducts.TabIndex = 75
        '
        'lblUnlockDB
        '
        Me.lblUnlockDB.AutoSize = True
        Me.lblUnlockDB.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblUnlockDB.Enabled = False
        Me.lblUnlockDB.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUnlockDB.ForeColor = System.Drawing.Color.MidnightBlue
        Me.lblUnlockDB.Location = New System.Drawing.Point(506, 11)
        Me.lblUnlockDB.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblUnlockDB.Name = "lblUnlockDB"
        Me.lblUnlockDB.Size = New System.Drawing.Size(96, 20)
        Me.lblUnlockDB.TabIndex = 74
        Me.lblUnlockDB.Text = "UnLock DB"
        '
        'cmbDBVersion
        '
        Me.cmbDBVersion.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDBVersion.Enabled = False
        Me.cmbDBVersion.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbDBVersion.FormattingEnabled = True
        Me.cmbDBVersion.Location = New System.Drawing.Point(276, 145)
        Me.cmbDBVersion.Margin = New System.Windows.Forms.Padding(4)
        Me.cmbDBVersion.Name = "cmbDBVersion"
        Me.cmbDBVersion.Size = New System.Drawing.Size(264, 28)
        Me.cmbDBVersion.TabIndex = 73
        '
        'chk40
        '
        Me.chk40._DataField = Nothing
        Me.chk40._DataValue = False
        Me.chk40._labelFontName = "Calibri"
        Me.chk40._labelFontSize = 10.0!
        Me.chk40._labelForeColor = System.Drawing.Color.Black
        Me.chk40._labelText = "4.0"
        Me.chk40.BackColor = System.Drawing.Color.Transparent
        Me.chk40.Checked = False
        Me.chk40.DisplayOnly = False
        Me.chk40.Enabled = False
        Me.chk40.Location = New System.Drawing.Point(462, 108)
        Me.chk40.Margin = New System.Windows.Forms.Padding(0)
        Me.chk40.Name = "chk40"
        Me.chk40.Size = New System.Drawing.Size(90, 25)
        Me.chk40.TabIndex = 72
        '
        'chk35
        '
        Me.chk35._DataField = Nothing
        Me.chk35._DataValue = False
        Me.chk35._labelFontName = "Calibri"
        Me.chk35._labelFontSize = 10.0!
        Me.chk35._labelForeColor = System.Drawing.Color.Black
        Me.chk35._labelText = "3.5"
        Me.chk35.BackColor = System.Drawing.Color.Transparent
        Me.chk35.Checked = False
        Me.chk35.DisplayOnly = False
        Me.chk35.Enabled = False
        Me.chk35.Location = New System.Drawing.Point(372, 108)
        Me.chk35.Margin = New System.Windows.Forms.Padding(0)
        Me.chk35.Name = "chk35"
        Me.chk35.Size = New System.Drawing.Size(71, 25)
        Me.chk35.TabIndex = 71
        '
        'chkStat24
        '
        Me.chkStat24._DataField = Nothing
        Me.chkStat24._DataValue = False
        Me.chkStat24._labelFontName = "Calibri"
        Me.chkStat24._labelFontSize = 10.0!
        Me.chkStat24._labelForeColor = System.Drawing.Color.Gray
        Me.chkStat24._labelText = "Rebuild 24 mth Stats"
        Me.chkStat24.BackColor = System.Drawing.Color.Transparent
        Me.chkStat24.Checked = False
        Me.chkStat24.DisplayOnly = False
        Me.chkStat24.Enabled = False
        Me.chkStat24.Location = New System.Drawing.Point(332, 36)
        Me.chkStat24.Margin = New System.Windows.Forms.Padding(0)
        Me.chkStat24.Name = "chkStat24"
        Me.chkStat24.Size = New System.Drawing.Size(194, 25)
        Me.chkStat24.TabIndex = 70
        '
        'chkYearHistoryActivated
        '
        Me.chkYearHistoryActivated._DataField = Nothing
        Me.chkYearHistoryActivated._DataValue = False
        Me.chkYearHistoryActivated._labelFontName = "Calibri"
        Me.chkYearHistoryActivated._labelFontSize = 10.0!
        Me.chkYearHistoryActivated._labelForeColor = System.Drawing.Color.Black
        Me.chkYearHistoryActivated._labelText = "File Transaction History"
        Me.chkYearHistoryActivated.BackColor = System.Drawing.Color.Transparent
        Me.chkYearHistoryActivated.Checked = False
        Me.chkYearHistoryActivated.DisplayOnly = False
        Me.chkYearHistoryActivated.Location = New System.Drawing.Point(39, 70)
        Me.chkYearHistoryActivated.Margin = New System.Windows.Forms.Padding(0)
        Me.chkYearHistoryActivated.Name = "chkYearHistoryActivated"
        Me.chkYearHistoryActivated.Size = New System.Drawing.Size(230, 25)
        Me.chkYearHistoryActivated.TabIndex = 69
        '
        'cmbFileHistory
        '
        Me.cmbFileHistory.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFileHistory.Enabled = False
        Me.cmbFileHistory.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbFileHistory.FormattingEnabled = True
        Me.cmbFileHistory.Location = New System.Drawing.Point(278, 68)
        Me.cmbFileHistory.Margin = New System.Windows.Forms.Padding(4)
        Me.cmbFileHistory.Name = "cmbFileHistory"
        Me.cmbFileHistory.Size = New System.Drawing.Size(264, 28)
        Me.cmbFileHistory.TabIndex = 68
        '
        'chk25
        '
        Me.chk25._DataField = Nothing
        Me.chk25._DataValue = False
        Me.chk25._labelFontName = "Calibri"
        Me.chk25._labelFontSize = 10.0!
        Me.chk25._labelForeColor = System.Drawing.Color.Black
        Me.chk25._labelText = "2.5"
        Me.chk25.BackColor = System.Drawing.Color.Transparent
        Me.chk25.Checked = False
        Me.chk25.DisplayOnly = False
        Me.chk25.Enabled = False
        Me.chk25.Location = New System.Drawing.Point(282, 108)
        Me.chk25.Margin = New System.Windows.Forms.Padding(0)
        Me.chk25.Name = "chk25"
        Me.chk25.Size = New System.Drawing.Size(72, 25)
        Me.chk25.TabIndex = 66
        '
        'chkReIndexDB
        '
        Me.chkReIndexDB._DataField = Nothing
        Me.chkReIndexDB._DataValue = False
        Me.chkReIndexDB._labelFontName = "Calibri"
        Me.chkReIndexDB._labelFontSize = 10.0!
        Me.chkReIndexDB._labelForeColor = System.Drawing.Color.Black
        Me.chkReIndexDB._labelText = "Unique UID"
        Me.chkReIndexDB.BackColor = System.Drawing.Color.Transparent
        Me.chkReIndexDB.Checked = False
        Me.chkReIndexDB.DisplayOnly = False
        Me.chkReIndexDB.Enabled = False
        Me.chkReIndexDB.Location = New System.Drawing.Point(39, 145)
        Me.chkReIndexDB.Margin = New System.Windows.Forms.Padding(0)
        Me.chkReIndexDB.Name = "chkReIndexDB"
        Me.chkReIndexDB.Size = New System.Drawing.Size(178, 25)
        Me.chkReIndexDB.TabIndex = 65
        '
        'chk999
        '
        Me.chk999._DataField = Nothing
        Me.chk999._DataValue = False
        Me.chk999._labelFontName = "Calibri"
        Me.chk999._labelFontSize = 10.0!
        Me.chk999._labelForeColor = System.Drawing.Color.Gray
        Me.chk999._labelText = "9.99 Structure"
        Me.chk999.BackColor = System.Drawing.Color.Transparent
        Me.chk999.Checked = False
        Me.chk999.DisplayOnly = False
        Me.chk999.Enabled = False
        Me.chk999.Location = New System.Drawing.Point(332, 11)
        Me.chk999.Margin = New System.Windows.Forms.Padding(0)
        Me.chk999.Name = "chk999"
        Me.chk999.Size = New System.Drawing.Size(170, 25)
        Me.chk999.TabIndex = 64
        '
        'chkOptimise
        '
        Me.chkOptimise._DataField = Nothing
        Me.chkOptimise._DataValue = False
        Me.chkOptimise._labelFontName = "Calibri"
        Me.chkOptimise._labelFontSize = 10.0!
        Me.chkOptimise._labelForeColor = System.Drawing.Color.Gray
        Me.chkOptimise._labelText = "Optimise Database Structure"
        Me.chkOptimise.BackColor = System.Drawing.Color.Transparent
        Me.chkOptimise.Checked = False
        Me.chkOptimise.DisplayOnly = False
        Me.chkOptimise.Enabled = False
        Me.chkOptimise.Location = New System.Drawing.Point(39, 11)
        Me.chkOptimise.Margin = New System.Windows.Forms.Padding(0)
        Me.chkOptimise.Name = "chkOptimise"
        Me.chkOptimise.Size = New System.Drawing.Size(278, 25)
        Me.chkOptimise.TabIndex = 63
        '
        'cmdReIndex
        '
        Me.cmdReIndex.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdReIndex.Enabled = False
        Me.cmdReIndex.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdReIndex.Location = New System.Drawing.Point(363, 443)
        Me.cmdReIndex.Margin = New System.Windows.Forms.Padding(4)
        Me.cmdReIndex.Name = "cmdReIndex"
        Me.cmdReIndex.Size = New System.Drawing.Size(134, 58)
        Me.cmdReIndex.TabIndex = 64
        Me.cmdReIndex.Text = "Re-Index Database"
        Me.cmdReIndex.UseVisualStyleBackColor = True
        '
        'lblStatus
        '
        Me.lblStatus.BackColor = System.Drawing.Color.FromArgb(CType(CType(215, Byte), Integer), CType(CType(228, Byte), Integer), CType(CType(242, Byte), Integer))
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(26, Byte), Integer), CType(CType(26, Byte), Integer))
        Me.lblStatus.Location = New System.Drawing.Point(0, 524)
        Me.lblStatus.Margin = New System.Windows.Forms.Padding(2)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(672, 22)
        Me.lblStatus.TabIndex = 66
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'prgOptimise
        '
        Me.prgOptimise.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.prgOptimise.Location = New System.Drawing.Point(0, 509)
        Me.prgOptimise.Margin = New System.Windows.Forms.Padding(4)
        Me.prgOptimise.Name = "prgOptimise"
        Me.prgOptimise.Size = New System.Drawing.Size(672, 15)
        Me.prgOptimise.TabIndex = 67
        Me.prgOptimise.Tag = ""
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(31, 469)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(128, 20)
        Me.Label1.TabIndex = 68
        Me.Label1.Text = "Enter Password"
        '
        'lblAnalysisFile
        '
        Me.lblAnalysisFile.AutoSize = True
        Me.lblAnalysisFile.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblAnalysisFile.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAnalysisFile.ForeColor = System.Drawing.Color.Blue
        Me.lblAnalysisFile.Location = New System.Drawing.Point(309, 468)
        Me.lblAnalysisFile.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblAnalysisFile.Name = "lblAnalysisFile"
        Me.lblAnalysisFile.Size = New System.Drawing.Size(178, 20)
        Me.lblAnalysisFile.TabIndex = 75
        Me.lblAnalysisFile.Text = "Generate Analysis File"
        Me.lblAnalysisFile.Visible = False
        '
        'Optimise
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(120.0!, 120.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.BackColor = System.Drawing.Color.Gainsboro
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.prgOptimise)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.cmdReIndex)
        Me.Controls.Add(Me.pnlOptions)
        Me.Controls.Add(Me.pnlConnect)
        Me.Controls.Add(Me.txtPassWord)
        Me.Controls.Add(Me.cmdRebuild)
        Me.Controls.Add(Me.pnlCaption)
        Me.Controls.Add(Me.lblAnalysisFile)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "Optimise"
        Me.Padding = New System.Windows.Forms.Padding(0, 0, 0, 2)
        Me.Size = New System.Drawing.Size(672, 548)
        Me.pnlCaption.ResumeLayout(False)
        Me.pnlCaption.PerformLayout()
        CType(Me.picCaption, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlConnect.ResumeLayout(False)
        Me.pnlConnect.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlOptions.ResumeLayout(False)
        Me.pnlOptions.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents pnlCaption As System.Windows.Forms.Panel
    Friend WithEvents picCaption As System.Windows.Forms.PictureBox
    Friend WithEvents lblCaption As System.Windows.Forms.Label
    Friend WithEvents txtPassWord As System.Windows.Forms.TextBox
    Friend WithEvents cmdRebuild As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents pnlConnect As System.Windows.Forms.Panel
    Friend WithEvents btnConnect As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents pnlOptions As System.Windows.Forms.Panel
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtFinishTime As System.Windows.Forms.Label
    Friend WithEvents txtStartTime As System.Windows.Forms.Label
    Friend WithEvents txtPBOFileSize As System.Windows.Forms.Label
    Friend WithEvents txtNewPBOFileSize As System.Windows.Forms.Label
    Friend WithEvents txtNewPBSFileSize As System.Windows.Forms.Label
    Friend WithEvents txtPBSFileSize As System.Windows.Forms.Label
    Friend WithEvents txtDB As System.Windows.Forms.Label
    Friend WithEvents txtServerIP As System.Windows.Forms.Label
    Friend WithEvents txtResize As System.Windows.Forms.TextBox
    Friend WithEvents chkOptimise As RalreNor.PBSCheckBox
    Friend WithEvents chk999 As RalreNor.PBSCheckBox
    Friend WithEvents chk25 As RalreNor.PBSCheckBox
    Friend WithEvents chkReIndexDB As RalreNor.PBSCheckBox
    Friend WithEvents cmdReIndex As System.Windows.Forms.Button
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txtName As System.Windows.Forms.Label
    Friend WithEvents lblPbsDate As System.Windows.Forms.Label
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents prgOptimise As System.Windows.Forms.ProgressBar
    Friend WithEvents cmbFileHistory As System.Windows.Forms.ComboBox
    Friend WithEvents chkYearHistoryActivated As RalreNor.PBSCheckBox
    Friend WithEvents chkStat24 As RalreNor.PBSCheckBox
    Friend WithEvents chk40 As RalreNor.PBSCheckBox
    Friend WithEvents chk35 As RalreNor.PBSCheckBox
    Friend WithEvents cmbDBVersion As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblUnlockDB As System.Windows.Forms.Label
    Friend WithEvents chkRemoveInactiveProducts As RalreNor.PBSCheckBox
    Friend WithEvents lblAnalysisFile As System.Windows.Forms.Label
End Class
