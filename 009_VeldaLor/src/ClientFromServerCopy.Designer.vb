<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ClientFromServerCopy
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ClientFromServerCopy))
        Me.chkRemoteServer = New RalreNor.PBSCheckBox()
        Me.chkEncrypt = New RalreNor.PBSCheckBox()
        Me.txtResize = New System.Windows.Forms.TextBox()
        Me.btnDetect = New System.Windows.Forms.Button()
        Me.chkUSBCopy = New RalreNor.PBSCheckBox()
        Me.cmbCopyToUSB = New System.Windows.Forms.ComboBox()
        Me.txtCustomFileSize = New System.Windows.Forms.Label()
        Me.txtReferenceFileSize = New System.Windows.Forms.Label()
        Me.txtTransactionFileSize = New System.Windows.Forms.Label()
        Me.txtPrimaryFileSize = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtName = New System.Windows.Forms.Label()
        Me.lblPbsDate = New System.Windows.Forms.Label()
        Me.txtDB = New System.Windows.Forms.Label()
        Me.txtServerIP = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.btnConnect = New System.Windows.Forms.Button()
        Me.chkCustom = New RalreNor.PBSCheckBox()
        Me.chkTransaction = New RalreNor.PBSCheckBox()
        Me.chkReference = New RalreNor.PBSCheckBox()
        Me.chkPrimary = New RalreNor.PBSCheckBox()
        Me.prgCustom = New System.Windows.Forms.ProgressBar()
        Me.prgReference = New System.Windows.Forms.ProgressBar()
        Me.prgTransaction = New System.Windows.Forms.ProgressBar()
        Me.prgPrimary = New System.Windows.Forms.ProgressBar()
        Me.pnlCaption = New System.Windows.Forms.Panel()
        Me.picCaption = New System.Windows.Forms.PictureBox()
        Me.lblCaption = New System.Windows.Forms.Label()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnStart = New System.Windows.Forms.Button()
        Me.pnlDuration = New System.Windows.Forms.Panel()
        Me.lblFinish = New System.Windows.Forms.Label()
        Me.lblStart = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.lblStatus = New System.Windows.Forms.Label()
        Dim pnlStatistics As System.Windows.Forms.Panel
        pnlStatistics = New System.Windows.Forms.Panel()
        pnlStatistics.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlCaption.SuspendLayout()
        CType(Me.picCaption, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlDuration.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlStatistics
        '
        pnlStatistics.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        pnlStatistics.Controls.Add(Me.chkRemoteServer)
        pnlStatistics.Controls.Add(Me.chkEncrypt)
        pnlStatistics.Controls.Add(Me.txtResize)
        pnlStatistics.Controls.Add(Me.btnDetect)
        pnlStatistics.Controls.Add(Me.chkUSBCopy)
        pnlStatistics.Controls.Add(Me.cmbCopyToUSB)
        pnlStatistics.Controls.Add(Me.txtCustomFileSize)
        pnlStatistics.Controls.Add(Me.txtReferenceFileSize)
        pnlStatistics.Controls.Add(Me.txtTransactionFileSize)
        pnlStatistics.Controls.Add(Me.txtPrimaryFileSize)
        pnlStatistics.Controls.Add(Me.Label10)
        pnlStatistics.Controls.Add(Me.txtName)
        pnlStatistics.Controls.Add(Me.lblPbsDate)
        pnlStatistics.Controls.Add(Me.txtDB)
        pnlStatistics.Controls.Add(Me.txtServerIP)
        pnlStatistics.Controls.Add(Me.Label4)
        pnlStatistics.Controls.Add(Me.Label2)
        pnlStatistics.Controls.Add(Me.PictureBox1)
        pnlStatistics.Controls.Add(Me.btnConnect)
        pnlStatistics.Controls.Add(Me.chkCustom)
        pnlStatistics.Controls.Add(Me.chkTransaction)
        pnlStatistics.Controls.Add(Me.chkReference)
        pnlStatistics.Controls.Add(Me.chkPrimary)
        pnlStatistics.Controls.Add(Me.prgCustom)
        pnlStatistics.Controls.Add(Me.prgReference)
        pnlStatistics.Controls.Add(Me.prgTransaction)
        pnlStatistics.Controls.Add(Me.prgPrimary)
        pnlStatistics.Location = New System.Drawing.Point(16, 46)
        pnlStatistics.Margin = New System.Windows.Forms.Padding(4)
        pnlStatistics.Name = "pnlStatistics"
        pnlStatistics.Size = New System.Drawing.Size(637, 318)
        pnlStatistics.TabIndex = 2
        '
        'chkRemoteServer
        '
        Me.chkRemoteServer._DataField = Nothing
        Me.chkRemoteServer._DataValue = False
        Me.chkRemoteServer._labelFontName = "Calibri"
        Me.chkRemoteServer._labelFontSize = 10.0!
        Me.chkRemoteServer._labelForeColor = System.Drawing.Color.Black
        Me.chkRemoteServer._labelText = "Data Compression"
        Me.chkRemoteServer.BackColor = System.Drawing.Color.Transparent
        Me.chkRemoteServer.Checked = False
        Me.chkRemoteServer.DisplayOnly = False
        Me.chkRemoteServer.Enabled = False
        Me.chkRemoteServer.Location = New System.Drawing.Point(454, 279)
        Me.chkRemoteServer.Margin = New System.Windows.Forms.Padding(0)
        Me.chkRemoteServer.Name = "chkRemoteServer"
        Me.chkRemoteServer.Size = New System.Drawing.Size(170, 24)
        Me.chkRemoteServer.TabIndex = 94
        '
        'chkEncrypt
        '
        Me.chkEncrypt._DataField = Nothing
        Me.chkEncrypt._DataValue = False
        Me.chkEncrypt._labelFontName = "Calibri"
        Me.chkEncrypt._labelFontSize = 10.0!
        Me.chkEncrypt._labelForeColor = System.Drawing.Color.Black
        Me.chkEncrypt._labelText = "Encrypt"
        Me.chkEncrypt.BackColor = System.Drawing.Color.Transparent
        Me.chkEncrypt.Checked = False
        Me.chkEncrypt.DisplayOnly = False
        Me.chkEncrypt.Enabled = False
        Me.chkEncrypt.Location = New System.Drawing.Point(329, 279)
        Me.chkEncrypt.Margin = New System.Windows.Forms.Padding(0)
        Me.chkEncrypt.Name = "chkEncrypt"
        Me.chkEncrypt.Size = New System.Drawing.Size(125, 24)
        Me.chkEncrypt.TabIndex = 92
        '
        'txtResize
        '
        Me.txtResize.BackColor = System.Drawing.Color.Gainsboro
        Me.txtResize.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtResize.Location = New System.Drawing.Point(600, 121)
        Me.txtResize.Margin = New System.Windows.Forms.Padding(4)
        Me.txtResize.Name = "txtResize"
        Me.txtResize.Size = New System.Drawing.Size(23, 26)
        Me.txtResize.TabIndex = 93
        Me.txtResize.Visible = False
        '
        'btnDetect
        '
        Me.btnDetect.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnDetect.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnDetect.ForeColor = System.Drawing.Color.DimGray
        Me.btnDetect.Location = New System.Drawing.Point(146, 278)
        Me.btnDetect.Margin = New System.Windows.Forms.Padding(4)
        Me.btnDetect.Name = "btnDetect"
        Me.btnDetect.Size = New System.Drawing.Size(70, 29)
        Me.btnDetect.TabIndex = 92
        Me.btnDetect.Text = "Detect"
        Me.btnDetect.UseVisualStyleBackColor = True
        '
        'chkUSBCopy
        '
        Me.chkUSBCopy._DataField = Nothing
        Me.chkUSBCopy._DataValue = False
        Me.chkUSBCopy._labelFontName = "Calibri"
        Me.chkUSBCopy._labelFontSize = 10.0!
        Me.chkUSBCopy._labelForeColor = System.Drawing.Color.Black
        Me.chkUSBCopy._labelText = "Copy to USB"
        Me.chkUSBCopy.BackColor = System.Drawing.Color.Transparent
        Me.chkUSBCopy.Checked = False
        Me.chkUSBCopy.DisplayOnly = False
        Me.chkUSBCopy.Location = New System.Drawing.Point(8, 281)
        Me.chkUSBCopy.Margin = New System.Windows.Forms.Padding(0)
        Me.chkUSBCopy.Name = "chkUSBCopy"
        Me.chkUSBCopy.Size = New System.Drawing.Size(135, 24)
        Me.chkUSBCopy.TabIndex = 91
        '
        'cmbCopyToUSB
        '
        Me.cmbCopyToUSB.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCopyToUSB.Enabled = False
        Me.cmbCopyToUSB.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbCopyToUSB.FormattingEnabled = True
        Me.cmbCopyToUSB.Location = New System.Drawing.Point(224, 279)
        Me.cmbCopyToUSB.Margin = New System.Windows.Forms.Padding(4)
        Me.cmbCopyToUSB.Name = "cmbCopyToUSB"
        Me.cmbCopyToUSB.Size = New System.Drawing.Size(96, 28)
        Me.cmbCopyToUSB.TabIndex = 90
        '
        'txtCustomFileSize
        '
        Me.txtCustomFileSize.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtCustomFileSize.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCustomFileSize.Location = New System.Drawing.Point(224, 245)
        Me.txtCustomFileSize.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtCustomFileSize.Name = "txtCustomFileSize"
        Me.txtCustomFileSize.Size = New System.Drawing.Size(98, 25)
        Me.txtCustomFileSize.TabIndex = 89
        Me.txtCustomFileSize.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtReferenceFileSize
        '
        Me.txtReferenceFileSize.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtReferenceFileSize.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtReferenceFileSize.Location = New System.Drawing.Point(224, 202)
        Me.txtReferenceFileSize.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtReferenceFileSize.Name = "txtReferenceFileSize"
        Me.txtReferenceFileSize.Size = New System.Drawing.Size(98, 25)
        Me.txtReferenceFileSize.TabIndex = 88
        Me.txtReferenceFileSize.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtTransactionFileSize
        '
        Me.txtTransactionFileSize.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtTransactionFileSize.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtTransactionFileSize.Location = New System.Drawing.Point(224, 162)
        Me.txtTransactionFileSize.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtTransactionFileSize.Name = "txtTransactionFileSize"
        Me.txtTransactionFileSize.Size = New System.Drawing.Size(98, 25)
        Me.txtTransactionFileSize.TabIndex = 87
        Me.txtTransactionFileSize.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtPrimaryFileSize
        '
        Me.txtPrimaryFileSize.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtPrimaryFileSize.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPrimaryFileSize.Location = New System.Drawing.Point(224, 121)
        Me.txtPrimaryFileSize.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtPrimaryFileSize.Name = "txtPrimaryFileSize"
        Me.txtPrimaryFileSize.Size = New System.Drawing.Size(98, 25)
        Me.txtPrimaryFileSize.TabIndex = 86
        Me.txtPrimaryFileSize.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(14, 88)
        Me.Label10.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(53, 20)
        Me.Label10.TabIndex = 85
        Me.Label10.Text = "Name"
        '
        'txtName
        '
        Me.txtName.BackColor = System.Drawing.Color.Gainsboro
        Me.txtName.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtName.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtName.Location = New System.Drawing.Point(128, 82)
        Me.txtName.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(331, 26)
        Me.txtName.TabIndex = 84
        Me.txtName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblPbsDate
        '
        Me.lblPbsDate.BackColor = System.Drawing.Color.Gainsboro
        Me.lblPbsDate.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblPbsDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.95!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPbsDate.Location = New System.Drawing.Point(466, 82)
        Me.lblPbsDate.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPbsDate.Name = "lblPbsDate"
        Me.lblPbsDate.Size = New System.Drawing.Size(125, 26)
        Me.lblPbsDate.TabIndex = 83
        Me.lblPbsDate.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtDB
        '
        Me.txtDB.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtDB.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDB.Location = New System.Drawing.Point(128, 42)
        Me.txtDB.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtDB.Name = "txtDB"
        Me.txtDB.Size = New System.Drawing.Size(299, 25)
        Me.txtDB.TabIndex = 82
        '
        'txtServerIP
        '
        Me.txtServerIP.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtServerIP.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtServerIP.Location = New System.Drawing.Point(128, 11)
        Me.txtServerIP.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtServerIP.Name = "txtServerIP"
        Me.txtServerIP.Size = New System.Drawing.Size(299, 25)
        Me.txtServerIP.TabIndex = 79
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(14, 12)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(78, 20)
        Me.Label4.TabIndex = 81
        Me.Label4.Text = "Server IP"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(12, 44)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(86, 20)
        Me.Label2.TabIndex = 80
        Me.Label2.Text = "DB Folder"
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(576, 11)
        Me.PictureBox1.Margin = New System.Windows.Forms.Padding(4)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(41, 44)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 65
        Me.PictureBox1.TabStop = False
        '
        'btnConnect
        '
        Me.btnConnect.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnConnect.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnConnect.Location = New System.Drawing.Point(454, 11)
        Me.btnConnect.Margin = New System.Windows.Forms.Padding(4)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(94, 44)
        Me.btnConnect.TabIndex = 64
        Me.btnConnect.Text = "Connect"
        Me.btnConnect.UseVisualStyleBackColor = True
        '
        'chkCustom
        '
        Me.chkCustom._DataField = Nothing
        Me.chkCustom._DataValue = False
        Me.chkCustom._labelFontName = "Calibri"
        Me.chkCustom._labelFontSize = 10.0!
        Me.chkCustom._labelForeColor = System.Drawing.Color.Black
        Me.chkCustom._labelText = "Custom Reports"
        Me.chkCustom.BackColor = System.Drawing.Color.Transparent
        Me.chkCustom.Checked = False
        Me.chkCustom.DisplayOnly = False
        Me.chkCustom.Location = New System.Drawing.Point(8, 245)
        Me.chkCustom.Margin = New System.Windows.Forms.Padding(0)
        Me.chkCustom.Name = "chkCustom"
        Me.chkCustom.Size = New System.Drawing.Size(180, 24)
        Me.chkCustom.TabIndex = 78
        '
        'chkTransaction
        '
        Me.chkTransaction._DataField = Nothing
        Me.chkTransaction._DataValue = False
        Me.chkTransaction._labelFontName = "Calibri"
        Me.chkTransaction._labelFontSize = 10.0!
        Me.chkTransaction._labelForeColor = System.Drawing.Color.Black
        Me.chkTransaction._labelText = "Transaction Database"
        Me.chkTransaction.BackColor = System.Drawing.Color.Transparent
        Me.chkTransaction.Checked = False
        Me.chkTransaction.DisplayOnly = False
        Me.chkTransaction.Location = New System.Drawing.Point(8, 162)
        Me.chkTransaction.Margin = New System.Windows.Forms.Padding(0)
        Me.chkTransaction.Name = "chkTransaction"
        Me.chkTransaction.Size = New System.Drawing.Size(192, 24)
        Me.chkTransaction.TabIndex = 77
        '
        'chkReference
        '
        Me.chkReference._DataField = Nothing
        Me.chkReference._DataValue = False
        Me.chkReference._labelFontName = "Calibri"
        Me.chkReference._labelFontSize = 10.0!
        Me.chkReference._labelForeColor = System.Drawing.Color.Black
        Me.chkReference._labelText = "Reference File"
        Me.chkReference.BackColor = System.Drawing.Color.Transparent
        Me.chkReference.Checked = False
        Me.chkReference.DisplayOnly = False
        Me.chkReference.Location = New System.Drawing.Point(8, 202)
        Me.chkReference.Margin = New System.Windows.Forms.Padding(0)
        Me.chkReference.Name = "chkReference"
        Me.chkReference.Size = New System.Drawing.Size(180, 24)
        Me.chkReference.TabIndex = 76
        '
        'chkPrimary
        '
        Me.chkPrimary._DataField = Nothing
        Me.chkPrimary._DataValue = False
        Me.chkPrimary._labelFontName = "Calibri"
        Me.chkPrimary._labelFontSize = 10.0!
        Me.chkPrimary._labelForeColor = System.Drawing.Color.Black
        Me.chkPrimary._labelText = "Primary Database"
        Me.chkPrimary.BackColor = System.Drawing.Color.Transparent
        Me.chkPrimary.Checked = False
        Me.chkPrimary.DisplayOnly = False
        Me.chkPrimary.Location = New System.Drawing.Point(8, 121)
        Me.chkPrimary.Margin = New System.Windows.Forms.Padding(0)
        Me.chkPrimary.Name = "chkPrimary"
        Me.chkPrimary.Size = New System.Drawing.Size(190, 24)
        Me.chkPrimary.TabIndex = 74
        '
        'prgCustom
        '
        Me.prgCustom.Location = New System.Drawing.Point(329, 245)
        Me.prgCustom.Margin = New System.Windows.Forms.Padding(4)
        Me.prgCustom.Name = "prgCustom"
        Me.prgCustom.Size = New System.Drawing.Size(260, 24)
        Me.prgCustom.TabIndex = 7
        '
        'prgReference
        '
        Me.prgReference.Location = New System.Drawing.Point(329, 202)
        Me.prgReference.Margin = New System.Windows.Forms.Padding(4)
        Me.prgReference.Name = "prgReference"
        Me.prgReference.Size = New System.Drawing.Size(260, 24)
        Me.prgReference.TabIndex = 6
        '
        'prgTransaction
        '
        Me.prgTransaction.Location = New System.Drawing.Point(329, 162)
        Me.prgTransaction.Margin = New System.Windows.Forms.Padding(4)
        Me.prgTransaction.Name = "prgTransaction"
        Me.prgTransaction.Size = New System.Drawing.Size(260, 24)
        Me.prgTransaction.TabIndex = 5
        '
        'prgPrimary
        '
        Me.prgPrimary.Location = New System.Drawing.Point(329, 121)
        Me.prgPrimary.Margin = New System.Windows.Forms.Padding(4)
        Me.prgPrimary.Name = "prgPrimary"
        Me.prgPrimary.Size = New System.Drawing.Size(260, 24)
        Me.prgPrimary.TabIndex = 4
        Me.prgPrimary.Tag = ""
        '
        'pnlCaption
        '
        Me.pnlCaption.BackColor = System.Drawing.Color.FromArgb(CType(CType(52, Byte), Integer), CType(CType(91, Byte), Integer), CType(CType(140, Byte), Integer))
        Me.pnlCaption.Controls.Add(Me.picCaption)
        Me.pnlCaption.Controls.Add(Me.lblCaption)
        Me.pnlCaption.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlCaption.Location = New System.Drawing.Point(0, 0)
        Me.pnlCaption.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlCaption.Name = "pnlCaption"
        Me.pnlCaption.Size = New System.Drawing.Size(674, 39)
        Me.pnlCaption.TabIndex = 1
        '
        'picCaption
        '
        Me.picCaption.BackColor = System.Drawing.Color.Transparent
        Me.picCaption.Image = My.Resources.Resources.objects_transform_24
        Me.picCaption.Location = New System.Drawing.Point(5, 4)
        Me.picCaption.Margin = New System.Windows.Forms.Padding(4)
        Me.picCaption.Name = "picCaption"
        Me.picCaption.Size = New System.Drawing.Size(30, 29)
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
        Me.lblCaption.Size = New System.Drawing.Size(208, 25)
        Me.lblCaption.TabIndex = 0
        Me.lblCaption.Text = "Backup to Workstation"
        '
        'btnCancel
        '
        Me.btnCancel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnCancel.Enabled = False
        Me.btnCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.Image = My.Resources.Resources.delete2_24
        Me.btnCancel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCancel.Location = New System.Drawing.Point(396, 378)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(4)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Padding = New System.Windows.Forms.Padding(6)
        Me.btnCancel.Size = New System.Drawing.Size(125, 54)
        Me.btnCancel.TabIndex = 9
        Me.btnCancel.Text = "       Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnStart
        '
        Me.btnStart.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnStart.Enabled = False
        Me.btnStart.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnStart.Image = My.Resources.Resources.check3_24
        Me.btnStart.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnStart.Location = New System.Drawing.Point(529, 378)
        Me.btnStart.Margin = New System.Windows.Forms.Padding(4)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Padding = New System.Windows.Forms.Padding(6)
        Me.btnStart.Size = New System.Drawing.Size(125, 54)
        Me.btnStart.TabIndex = 8
        Me.btnStart.Text = "     Start"
        Me.btnStart.UseVisualStyleBackColor = True
        '
        'pnlDuration
        '
        Me.pnlDuration.Controls.Add(Me.lblFinish)
        Me.pnlDuration.Controls.Add(Me.lblStart)
        Me.pnlDuration.Controls.Add(Me.Label8)
        Me.pnlDuration.Controls.Add(Me.Label7)
        Me.pnlDuration.Location = New System.Drawing.Point(16, 368)
        Me.pnlDuration.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlDuration.Name = "pnlDuration"
        Me.pnlDuration.Size = New System.Drawing.Size(175, 82)
        Me.pnlDuration.TabIndex = 11
        '
        'lblFinish
        '
        Me.lblFinish.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblFinish.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFinish.Location = New System.Drawing.Point(81, 45)
        Me.lblFinish.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblFinish.Name = "lblFinish"
        Me.lblFinish.Size = New System.Drawing.Size(82, 24)
        Me.lblFinish.TabIndex = 56
        Me.lblFinish.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblStart
        '
        Me.lblStart.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStart.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStart.Location = New System.Drawing.Point(81, 9)
        Me.lblStart.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblStart.Name = "lblStart"
        Me.lblStart.Size = New System.Drawing.Size(82, 24)
        Me.lblStart.TabIndex = 55
        Me.lblStart.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(15, 48)
        Me.Label8.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(54, 20)
        Me.Label8.TabIndex = 54
        Me.Label8.Text = "Finish"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(15, 11)
        Me.Label7.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(45, 20)
        Me.Label7.TabIndex = 53
        Me.Label7.Text = "Start"
        '
        'lblStatus
        '
        Me.lblStatus.BackColor = System.Drawing.Color.FromArgb(CType(CType(215, Byte), Integer), CType(CType(228, Byte), Integer), CType(CType(242, Byte), Integer))
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.ForeColor = System.Drawing.Color.Black
        Me.lblStatus.Location = New System.Drawing.Point(0, 454)
        Me.lblStatus.Margin = New System.Windows.Forms.Padding(2)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(674, 22)
        Me.lblStatus.TabIndex = 63
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ClientFromServerCopy
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(120.0!, 120.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.BackColor = System.Drawing.Color.Gainsboro
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.pnlDuration)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnStart)
        Me.Controls.Add(pnlStatistics)
        Me.Controls.Add(Me.pnlCaption)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "ClientFromServerCopy"
        Me.Size = New System.Drawing.Size(674, 476)
        pnlStatistics.ResumeLayout(False)
        pnlStatistics.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlCaption.ResumeLayout(False)
        Me.pnlCaption.PerformLayout()
        CType(Me.picCaption, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlDuration.ResumeLayout(False)
        Me.pnlDuration.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlCaption As System.Windows.Forms.Panel
    Friend WithEvents picCaption As System.Windows.Forms.PictureBox
    Friend WithEvents lblCaption As System.Windows.Forms.Label
    Friend WithEvents chkCustom As RalreNor.PBSCheckBox
    Friend WithEvents chkTransaction As RalreNor.PBSCheckBox
    Friend WithEvents chkReference As RalreNor.PBSCheckBox
    Friend WithEvents chkPrimary As RalreNor.PBSCheckBox
    Friend WithEvents prgCustom As System.Windows.Forms.ProgressBar
    Friend WithEvents prgReference As System.Windows.Forms.ProgressBar
    Friend WithEvents prgTransaction As System.Windows.Forms.ProgressBar
    Friend WithEvents prgPrimary As System.Windows.Forms.ProgressBar
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnStart As System.Windows.Forms.Button
    Friend WithEvents pnlDuration As System.Windows.Forms.Panel
    Friend WithEvents lblFinish As System.Windows.Forms.Label
    Friend WithEvents lblStart As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents btnConnect As System.Windows.Forms.Button
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txtName As System.Windows.Forms.Label
    Friend WithEvents lblPbsDate As System.Windows.Forms.Label
    Friend WithEvents txtDB As System.Windows.Forms.Label
    Friend WithEvents txtServerIP As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtCustomFileSize As System.Windows.Forms.Label
    Friend WithEvents txtReferenceFileSize As System.Windows.Forms.Label
    Friend WithEvents txtTransactionFileSize As System.Windows.Forms.Label
    Friend WithEvents txtPrimaryFileSize As System.Windows.Forms.Label
    Friend WithEvents chkUSBCopy As RalreNor.PBSCheckBox
    Friend WithEvents cmbCopyToUSB As System.Windows.Forms.ComboBox
    Friend WithEvents btnDetect As System.Windows.Forms.Button
    Friend WithEvents txtResize As System.Windows.Forms.TextBox
    Friend WithEvents chkRemoteServer As RalreNor.PBSCheckBox
    Friend WithEvents chkEncrypt As RalreNor.PBSCheckBox

End Class
