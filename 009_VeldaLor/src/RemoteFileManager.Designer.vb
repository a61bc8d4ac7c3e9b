<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RemoteFileManager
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RemoteFileManager))
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle12 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle13 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle14 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle15 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle16 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle18 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle17 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.pnlCaption = New System.Windows.Forms.Panel()
        Me.picCaption = New System.Windows.Forms.PictureBox()
        Me.lblCaption = New System.Windows.Forms.Label()
        Me.pnlConnect = New System.Windows.Forms.Panel()
        Me.lblLocalFolderPath = New System.Windows.Forms.TextBox()
        Me.picAddCustomFolder = New System.Windows.Forms.PictureBox()
        Me.txtResize = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.picSelectFolder = New System.Windows.Forms.PictureBox()
        Me.lblLocalFolder = New System.Windows.Forms.Label()
        Me.cmbRemoteFolder = New System.Windows.Forms.ComboBox()
        Me.lblRemoteFolder = New System.Windows.Forms.Label()
        Me.lblName = New System.Windows.Forms.Label()
        Me.txtDB = New System.Windows.Forms.Label()
        Me.lblServerIP = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.btnConnect = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.prgFileManager = New System.Windows.Forms.ProgressBar()
        Me.dlgLocalFolderBrowser = New System.Windows.Forms.FolderBrowserDialog()
        Me.dgvRemoteFiles = New System.Windows.Forms.DataGridView()
        Me.RemoteFileName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.RemoteFileSize = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.RemoteFileModified = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.RemoteFileSelected = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.RemoteFileSizeSortValue = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.RemoteFileModifiedSortValue = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.picRemoteUnCheck = New System.Windows.Forms.PictureBox()
        Me.picRemoteCheck = New System.Windows.Forms.PictureBox()
        Me.picLocalUnCheck = New System.Windows.Forms.PictureBox()
        Me.picLocalCheck = New System.Windows.Forms.PictureBox()
        Me.pnlButtons = New System.Windows.Forms.Panel()
        Me.btnDeleteLocal = New System.Windows.Forms.Button()
        Me.btnDeleteRemote = New System.Windows.Forms.Button()
        Me.btnDownLoad = New System.Windows.Forms.Button()
        Me.btnUpload = New System.Windows.Forms.Button()
        Me.dgvLocalFiles = New System.Windows.Forms.DataGridView()
        Me.LocalFileName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.LocalFileSize = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.LocalFileModified = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.LocalFileSelected = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtFindLocalFile = New System.Windows.Forms.TextBox()
        Me.txtFindRemoteFile = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.pnlCustomDirectory = New System.Windows.Forms.Panel()
        Me.btnDirectoryCancel = New System.Windows.Forms.Button()
        Me.btnDirectoryDelLine = New System.Windows.Forms.Button()
        Me.btnDirectoryAddLine = New System.Windows.Forms.Button()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.btnDirectorySave = New System.Windows.Forms.Button()
        Me.dgDirectoryList = New System.Windows.Forms.DataGridView()
        Me.colRemoteFolderName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.lblRemoteFilesFound = New System.Windows.Forms.Label()
        Me.lblLocalFilesFound = New System.Windows.Forms.Label()
        Me.picRefreshLocal = New System.Windows.Forms.PictureBox()
        Me.pnlCaption.SuspendLayout()
        CType(Me.picCaption, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlConnect.SuspendLayout()
        CType(Me.picAddCustomFolder, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picSelectFolder, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvRemoteFiles, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picRemoteUnCheck, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picRemoteCheck, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picLocalUnCheck, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picLocalCheck, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlButtons.SuspendLayout()
        CType(Me.dgvLocalFiles, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlCustomDirectory.SuspendLayout()
        CType(Me.dgDirectoryList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.picRefreshLocal, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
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
        Me.pnlCaption.Size = New System.Drawing.Size(1163, 38)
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
        Me.lblCaption.Size = New System.Drawing.Size(198, 25)
        Me.lblCaption.TabIndex = 0
        Me.lblCaption.Text = "Remote File Manager"
        '
        'pnlConnect
        '
        Me.pnlConnect.Controls.Add(Me.lblLocalFolderPath)
        Me.pnlConnect.Controls.Add(Me.picAddCustomFolder)
        Me.pnlConnect.Controls.Add(Me.txtResize)
        Me.pnlConnect.Controls.Add(Me.Label1)
        Me.pnlConnect.Controls.Add(Me.picSelectFolder)
        Me.pnlConnect.Controls.Add(Me.lblLocalFolder)
        Me.pnlConnect.Controls.Add(Me.cmbRemoteFolder)
        Me.pnlConnect.Controls.Add(Me.lblRemoteFolder)
        Me.pnlConnect.Controls.Add(Me.lblName)
        Me.pnlConnect.Controls.Add(Me.txtDB)
        Me.pnlConnect.Controls.Add(Me.lblServerIP)
        Me.pnlConnect.Controls.Add(Me.Label4)
        Me.pnlConnect.Controls.Add(Me.btnConnect)
        Me.pnlConnect.Controls.Add(Me.PictureBox1)
        Me.pnlConnect.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlConnect.Location = New System.Drawing.Point(0, 38)
        Me.pnlConnect.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlConnect.Name = "pnlConnect"
        Me.pnlConnect.Size = New System.Drawing.Size(1163, 102)
        Me.pnlConnect.TabIndex = 43
        '
        'lblLocalFolderPath
        '
        Me.lblLocalFolderPath.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.lblLocalFolderPath.Location = New System.Drawing.Point(124, 64)
        Me.lblLocalFolderPath.Name = "lblLocalFolderPath"
        Me.lblLocalFolderPath.Size = New System.Drawing.Size(399, 27)
        Me.lblLocalFolderPath.TabIndex = 0
        '
        'picAddCustomFolder
        '
        Me.picAddCustomFolder.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picAddCustomFolder.Image = My.Resources.Resources.row_add_after_48
        Me.picAddCustomFolder.Location = New System.Drawing.Point(1078, 62)
        Me.picAddCustomFolder.Margin = New System.Windows.Forms.Padding(4)
        Me.picAddCustomFolder.Name = "picAddCustomFolder"
        Me.picAddCustomFolder.Size = New System.Drawing.Size(30, 30)
        Me.picAddCustomFolder.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picAddCustomFolder.TabIndex = 98
        Me.picAddCustomFolder.TabStop = False
        Me.picAddCustomFolder.Visible = False
        '
        'txtResize
        '
        Me.txtResize.BackColor = System.Drawing.Color.Gainsboro
        Me.txtResize.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtResize.Location = New System.Drawing.Point(1131, 8)
        Me.txtResize.Margin = New System.Windows.Forms.Padding(4)
        Me.txtResize.Name = "txtResize"
        Me.txtResize.Size = New System.Drawing.Size(23, 26)
        Me.txtResize.TabIndex = 97
        Me.txtResize.Visible = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(389, 18)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(53, 20)
        Me.Label1.TabIndex = 95
        Me.Label1.Text = "Name"
        '
        'picSelectFolder
        '
        Me.picSelectFolder.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picSelectFolder.Image = CType(resources.GetObject("picSelectFolder.Image"), System.Drawing.Image)
        Me.picSelectFolder.Location = New System.Drawing.Point(530, 62)
        Me.picSelectFolder.Margin = New System.Windows.Forms.Padding(4)
        Me.picSelectFolder.Name = "picSelectFolder"
        Me.picSelectFolder.Size = New System.Drawing.Size(30, 30)
        Me.picSelectFolder.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picSelectFolder.TabIndex = 94
        Me.picSelectFolder.TabStop = False
        '
        'lblLocalFolder
        '
        Me.lblLocalFolder.AutoSize = True
        Me.lblLocalFolder.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLocalFolder.Location = New System.Drawing.Point(11, 66)
        Me.lblLocalFolder.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblLocalFolder.Name = "lblLocalFolder"
        Me.lblLocalFolder.Size = New System.Drawing.Size(102, 20)
        Me.lblLocalFolder.TabIndex = 92
        Me.lblLocalFolder.Text = "Local Folder"
        '
        'cmbRemoteFolder
        '
        Me.cmbRemoteFolder.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmbRemoteFolder.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbRemoteFolder.Enabled = False
        Me.cmbRemoteFolder.Font = New System.Drawing.Font("Arial", 10.2!)
        Me.cmbRemoteFolder.FormattingEnabled = True
        Me.cmbRemoteFolder.Location = New System.Drawing.Point(711, 60)
        Me.cmbRemoteFolder.Margin = New System.Windows.Forms.Padding(4)
        Me.cmbRemoteFolder.Name = "cmbRemoteFolder"
        Me.cmbRemoteFolder.Size = New System.Drawing.Size(350, 27)
        Me.cmbRemoteFolder.TabIndex = 1
        '
        'lblRemoteFolder
        '
        Me.lblRemoteFolder.AutoSize = True
        Me.lblRemoteFolder.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRemoteFolder.Location = New System.Drawing.Point(578, 66)
        Me.lblRemoteFolder.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblRemoteFolder.Name = "lblRemoteFolder"
        Me.lblRemoteFolder.Size = New System.Drawing.Size(119, 20)
        Me.lblRemoteFolder.TabIndex = 90
        Me.lblRemoteFolder.Text = "Remote Folder"
        '
        'lblName
        '
        Me.lblName.BackColor = System.Drawing.Color.Gainsboro
        Me.lblName.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblName.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblName.Location = New System.Drawing.Point(452, 14)
        Me.lblName.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(486, 28)
        Me.lblName.TabIndex = 77
        Me.lblName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtDB
        '
        Me.txtDB.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtDB.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDB.Location = New System.Drawing.Point(946, 15)
        Me.txtDB.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtDB.Name = "txtDB"
        Me.txtDB.Size = New System.Drawing.Size(15, 28)
        Me.txtDB.TabIndex = 70
        Me.txtDB.Visible = False
        '
        'lblServerIP
        '
        Me.lblServerIP.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblServerIP.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblServerIP.Location = New System.Drawing.Point(124, 14)
        Me.lblServerIP.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblServerIP.Name = "lblServerIP"
        Me.lblServerIP.Size = New System.Drawing.Size(242, 28)
        Me.lblServerIP.TabIndex = 47
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(12, 18)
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
        Me.btnConnect.Location = New System.Drawing.Point(969, 8)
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
        Me.PictureBox1.Location = New System.Drawing.Point(1078, 6)
        Me.PictureBox1.Margin = New System.Windows.Forms.Padding(4)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(41, 46)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 51
        Me.PictureBox1.TabStop = False
        '
        'lblStatus
        '
        Me.lblStatus.BackColor = System.Drawing.Color.FromArgb(CType(CType(215, Byte), Integer), CType(CType(228, Byte), Integer), CType(CType(242, Byte), Integer))
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(26, Byte), Integer), CType(CType(26, Byte), Integer))
        Me.lblStatus.Location = New System.Drawing.Point(0, 701)
        Me.lblStatus.Margin = New System.Windows.Forms.Padding(2)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(1163, 22)
        Me.lblStatus.TabIndex = 66
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'prgFileManager
        '
        Me.prgFileManager.BackColor = System.Drawing.Color.Gainsboro
        Me.prgFileManager.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.prgFileManager.Location = New System.Drawing.Point(0, 686)
        Me.prgFileManager.Margin = New System.Windows.Forms.Padding(4)
        Me.prgFileManager.Name = "prgFileManager"
        Me.prgFileManager.Size = New System.Drawing.Size(1163, 15)
        Me.prgFileManager.TabIndex = 67
        Me.prgFileManager.Tag = ""
        '
        'dgvRemoteFiles
        '
        Me.dgvRemoteFiles.AllowUserToAddRows = False
        Me.dgvRemoteFiles.AllowUserToDeleteRows = False
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.WhiteSmoke
        Me.dgvRemoteFiles.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle3
        Me.dgvRemoteFiles.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgvRemoteFiles.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.FromArgb(CType(CType(52, Byte), Integer), CType(CType(91, Byte), Integer), CType(CType(140, Byte), Integer))
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Arial", 9.5!)
        DataGridViewCellStyle4.ForeColor = System.Drawing.Color.WhiteSmoke
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvRemoteFiles.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.dgvRemoteFiles.ColumnHeadersHeight = 22
        Me.dgvRemoteFiles.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.RemoteFileName, Me.RemoteFileSize, Me.RemoteFileModified, Me.RemoteFileSelected, Me.RemoteFileSizeSortValue, Me.RemoteFileModifiedSortValue})
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Arial", 9.5!)
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvRemoteFiles.DefaultCellStyle = DataGridViewCellStyle1
        Me.dgvRemoteFiles.EnableHeadersVisualStyles = False
        Me.dgvRemoteFiles.Location = New System.Drawing.Point(4, 34)
        Me.dgvRemoteFiles.Margin = New System.Windows.Forms.Padding(4)
        Me.dgvRemoteFiles.MultiSelect = False
        Me.dgvRemoteFiles.Name = "dgvRemoteFiles"
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle7.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Arial", 9.5!)
        DataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvRemoteFiles.RowHeadersDefaultCellStyle = DataGridViewCellStyle7
        Me.dgvRemoteFiles.RowHeadersWidth = 20
        DataGridViewCellStyle8.Font = New System.Drawing.Font("Arial", 9.5!)
        Me.dgvRemoteFiles.RowsDefaultCellStyle = DataGridViewCellStyle8
        Me.dgvRemoteFiles.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvRemoteFiles.Size = New System.Drawing.Size(556, 427)
        Me.dgvRemoteFiles.TabIndex = 1
        '
        'RemoteFileName
        '
        Me.RemoteFileName.DataPropertyName = "RemoteFileName"
        Me.RemoteFileName.FillWeight = 200.0!
        Me.RemoteFileName.HeaderText = "File Name"
        Me.RemoteFileName.Name = "RemoteFileName"
        Me.RemoteFileName.ReadOnly = True
        '
        'RemoteFileSize
        '
        Me.RemoteFileSize.DataPropertyName = "RemoteFileSize"
        DataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle9.ForeColor = System.Drawing.Color.Gray
        DataGridViewCellStyle9.Format = "###,###,##0"
        Me.RemoteFileSize.DefaultCellStyle = DataGridViewCellStyle9
        Me.RemoteFileSize.FillWeight = 80.0!
        Me.RemoteFileSize.HeaderText = "Size"
        Me.RemoteFileSize.Name = "RemoteFileSize"
        Me.RemoteFileSize.ReadOnly = True
        Me.RemoteFileSize.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'RemoteFileModified
        '
        Me.RemoteFileModified.DataPropertyName = "RemoteFileModified"
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle5.ForeColor = System.Drawing.Color.Gray
        DataGridViewCellStyle5.Format = "dd/MM/yyyy"
        Me.RemoteFileModified.DefaultCellStyle = DataGridViewCellStyle5
        Me.RemoteFileModified.FillWeight = 80.0!
        Me.RemoteFileModified.HeaderText = "Modified"
        Me.RemoteFileModified.Name = "RemoteFileModified"
        Me.RemoteFileModified.ReadOnly = True
        Me.RemoteFileModified.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'RemoteFileSelected
        '
        Me.RemoteFileSelected.DataPropertyName = "RemoteFileSelected"
        Me.RemoteFileSelected.FillWeight = 50.0!
        Me.RemoteFileSelected.HeaderText = ""
        Me.RemoteFileSelected.Name = "RemoteFileSelected"
        '
        'RemoteFileSizeSortValue
        '
        Me.RemoteFileSizeSortValue.DataPropertyName = "RemoteFileSizeSortValue"
        Me.RemoteFileSizeSortValue.HeaderText = "RemoteFileSizeSortValue"
        Me.RemoteFileSizeSortValue.Name = "RemoteFileSizeSortValue"
        Me.RemoteFileSizeSortValue.Visible = False
        '
        'RemoteFileModifiedSortValue
        '
        Me.RemoteFileModifiedSortValue.DataPropertyName = "RemoteFileModifiedSortValue"
        Me.RemoteFileModifiedSortValue.HeaderText = "RemoteFileModifiedSortValue"
        Me.RemoteFileModifiedSortValue.Name = "RemoteFileModifiedSortValue"
        Me.RemoteFileModifiedSortValue.Visible = False
        '
        'picRemoteUnCheck
        '
        Me.picRemoteUnCheck.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picRemoteUnCheck.Image = CType(resources.GetObject("picRemoteUnCheck.Image"), System.Drawing.Image)
        Me.picRemoteUnCheck.Location = New System.Drawing.Point(1109, 18)
        Me.picRemoteUnCheck.Margin = New System.Windows.Forms.Padding(4)
        Me.picRemoteUnCheck.Name = "picRemoteUnCheck"
        Me.picRemoteUnCheck.Size = New System.Drawing.Size(30, 30)
        Me.picRemoteUnCheck.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picRemoteUnCheck.TabIndex = 101
        Me.picRemoteUnCheck.TabStop = False
        Me.ToolTip1.SetToolTip(Me.picRemoteUnCheck, "Uncheck All Remote files...")
        '
        'picRemoteCheck
        '
        Me.picRemoteCheck.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picRemoteCheck.Image = CType(resources.GetObject("picRemoteCheck.Image"), System.Drawing.Image)
        Me.picRemoteCheck.Location = New System.Drawing.Point(1064, 18)
        Me.picRemoteCheck.Margin = New System.Windows.Forms.Padding(4)
        Me.picRemoteCheck.Name = "picRemoteCheck"
        Me.picRemoteCheck.Size = New System.Drawing.Size(30, 30)
        Me.picRemoteCheck.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picRemoteCheck.TabIndex = 100
        Me.picRemoteCheck.TabStop = False
        Me.ToolTip1.SetToolTip(Me.picRemoteCheck, "Check All Remote Files")
        '
        'picLocalUnCheck
        '
        Me.picLocalUnCheck.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picLocalUnCheck.Image = CType(resources.GetObject("picLocalUnCheck.Image"), System.Drawing.Image)
        Me.picLocalUnCheck.Location = New System.Drawing.Point(64, 18)
        Me.picLocalUnCheck.Margin = New System.Windows.Forms.Padding(4)
        Me.picLocalUnCheck.Name = "picLocalUnCheck"
        Me.picLocalUnCheck.Size = New System.Drawing.Size(30, 30)
        Me.picLocalUnCheck.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picLocalUnCheck.TabIndex = 99
        Me.picLocalUnCheck.TabStop = False
        Me.ToolTip1.SetToolTip(Me.picLocalUnCheck, "Uncheck All Local Files")
        '
        'picLocalCheck
        '
        Me.picLocalCheck.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picLocalCheck.Image = CType(resources.GetObject("picLocalCheck.Image"), System.Drawing.Image)
        Me.picLocalCheck.Location = New System.Drawing.Point(19, 18)
        Me.picLocalCheck.Margin = New System.Windows.Forms.Padding(4)
        Me.picLocalCheck.Name = "picLocalCheck"
        Me.picLocalCheck.Size = New System.Drawing.Size(30, 30)
        Me.picLocalCheck.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picLocalCheck.TabIndex = 98
        Me.picLocalCheck.TabStop = False
        Me.ToolTip1.SetToolTip(Me.picLocalCheck, "Check All Local Files")
        '
        'pnlButtons
        '
        Me.pnlButtons.Controls.Add(Me.btnDeleteLocal)
        Me.pnlButtons.Controls.Add(Me.picRemoteUnCheck)
        Me.pnlButtons.Controls.Add(Me.picRemoteCheck)
        Me.pnlButtons.Controls.Add(Me.picLocalUnCheck)
        Me.pnlButtons.Controls.Add(Me.picLocalCheck)
        Me.pnlButtons.Controls.Add(Me.btnDeleteRemote)
        Me.pnlButtons.Controls.Add(Me.btnDownLoad)
        Me.pnlButtons.Controls.Add(Me.btnUpload)
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlButtons.Location = New System.Drawing.Point(0, 620)
        Me.pnlButtons.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Size = New System.Drawing.Size(1163, 66)
        Me.pnlButtons.TabIndex = 95
        '
        'btnDeleteLocal
        '
        Me.btnDeleteLocal.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnDeleteLocal.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnDeleteLocal.Image = My.Resources.Resources.selection_delete_24
        Me.btnDeleteLocal.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnDeleteLocal.Location = New System.Drawing.Point(124, 11)
        Me.btnDeleteLocal.Margin = New System.Windows.Forms.Padding(4)
        Me.btnDeleteLocal.Name = "btnDeleteLocal"
        Me.btnDeleteLocal.Size = New System.Drawing.Size(200, 46)
        Me.btnDeleteLocal.TabIndex = 102
        Me.btnDeleteLocal.Text = "Delete Local Files"
        Me.btnDeleteLocal.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnDeleteLocal.UseVisualStyleBackColor = True
        '
        'btnDeleteRemote
        '
        Me.btnDeleteRemote.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnDeleteRemote.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnDeleteRemote.Image = My.Resources.Resources.selection_delete_24
        Me.btnDeleteRemote.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnDeleteRemote.Location = New System.Drawing.Point(834, 10)
        Me.btnDeleteRemote.Margin = New System.Windows.Forms.Padding(4)
        Me.btnDeleteRemote.Name = "btnDeleteRemote"
        Me.btnDeleteRemote.Size = New System.Drawing.Size(215, 46)
        Me.btnDeleteRemote.TabIndex = 97
        Me.btnDeleteRemote.Text = "Delete Remote Files"
        Me.btnDeleteRemote.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnDeleteRemote.UseVisualStyleBackColor = True
        '
        'btnDownLoad
        '
        Me.btnDownLoad.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnDownLoad.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnDownLoad.Image = My.Resources.Resources.arrow_left_blue1
        Me.btnDownLoad.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnDownLoad.Location = New System.Drawing.Point(585, 10)
        Me.btnDownLoad.Margin = New System.Windows.Forms.Padding(4)
        Me.btnDownLoad.Name = "btnDownLoad"
        Me.btnDownLoad.Size = New System.Drawing.Size(236, 46)
        Me.btnDownLoad.TabIndex = 1
        Me.btnDownLoad.Text = "Download Remote Files"
        Me.btnDownLoad.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnDownLoad.UseVisualStyleBackColor = True
        '
        'btnUpload
        '
        Me.btnUpload.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnUpload.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnUpload.Image = My.Resources.Resources.arrow_right_blue
        Me.btnUpload.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnUpload.Location = New System.Drawing.Point(331, 11)
        Me.btnUpload.Margin = New System.Windows.Forms.Padding(4)
        Me.btnUpload.Name = "btnUpload"
        Me.btnUpload.Size = New System.Drawing.Size(226, 46)
        Me.btnUpload.TabIndex = 0
        Me.btnUpload.Text = "Upload Local Files"
        Me.btnUpload.UseVisualStyleBackColor = True
        '
        'dgvLocalFiles
        '
        Me.dgvLocalFiles.AllowUserToAddRows = False
        Me.dgvLocalFiles.AllowUserToDeleteRows = False
        DataGridViewCellStyle11.BackColor = System.Drawing.Color.WhiteSmoke
        Me.dgvLocalFiles.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle11
        Me.dgvLocalFiles.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgvLocalFiles.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle12.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle12.BackColor = System.Drawing.Color.FromArgb(CType(CType(52, Byte), Integer), CType(CType(91, Byte), Integer), CType(CType(140, Byte), Integer))
        DataGridViewCellStyle12.Font = New System.Drawing.Font("Arial", 9.5!)
        DataGridViewCellStyle12.ForeColor = System.Drawing.Color.WhiteSmoke
        DataGridViewCellStyle12.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvLocalFiles.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle12
        Me.dgvLocalFiles.ColumnHeadersHeight = 22
        Me.dgvLocalFiles.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.LocalFileName, Me.LocalFileSize, Me.LocalFileModified, Me.LocalFileSelected})
        DataGridViewCellStyle13.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle13.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle13.Font = New System.Drawing.Font("Arial", 9.5!)
        DataGridViewCellStyle13.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle13.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle13.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle13.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvLocalFiles.DefaultCellStyle = DataGridViewCellStyle13
        Me.dgvLocalFiles.EnableHeadersVisualStyles = False
        Me.dgvLocalFiles.Location = New System.Drawing.Point(9, 178)
        Me.dgvLocalFiles.Margin = New System.Windows.Forms.Padding(4)
        Me.dgvLocalFiles.MultiSelect = False
        Me.dgvLocalFiles.Name = "dgvLocalFiles"
        DataGridViewCellStyle10.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle10.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle10.Font = New System.Drawing.Font("Arial", 9.5!)
        DataGridViewCellStyle10.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        DataGridViewCellStyle10.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle10.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle10.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvLocalFiles.RowHeadersDefaultCellStyle = DataGridViewCellStyle10
        Me.dgvLocalFiles.RowHeadersWidth = 20
        DataGridViewCellStyle14.Font = New System.Drawing.Font("Arial", 9.5!)
        Me.dgvLocalFiles.RowsDefaultCellStyle = DataGridViewCellStyle14
        Me.dgvLocalFiles.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvLocalFiles.Size = New System.Drawing.Size(556, 427)
        Me.dgvLocalFiles.TabIndex = 1
        '
        'LocalFileName
        '
        Me.LocalFileName.DataPropertyName = "LocalFileName"
        Me.LocalFileName.FillWeight = 200.0!
        Me.LocalFileName.HeaderText = "File Name"
        Me.LocalFileName.Name = "LocalFileName"
        Me.LocalFileName.ReadOnly = True
        '
        'LocalFileSize
        '
        Me.LocalFileSize.DataPropertyName = "LocalFileSize"
        DataGridViewCellStyle15.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle15.ForeColor = System.Drawing.Color.Gray
        DataGridViewCellStyle15.Format = "###,###,##0"
        Me.LocalFileSize.DefaultCellStyle = DataGridViewCellStyle15
        Me.LocalFileSize.FillWeight = 80.0!
        Me.LocalFileSize.HeaderText = "Size"
        Me.LocalFileSize.Name = "LocalFileSize"
        Me.LocalFileSize.ReadOnly = True
        '
        'LocalFileModified
        '
        Me.LocalFileModified.DataPropertyName = "LocalFileModified"
        DataGridViewCellStyle16.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle16.ForeColor = System.Drawing.Color.Gray
        DataGridViewCellStyle16.Format = "dd/MM/yyyy"
        Me.LocalFileModified.DefaultCellStyle = DataGridViewCellStyle16
        Me.LocalFileModified.FillWeight = 80.0!
        Me.LocalFileModified.HeaderText = "Modified"
        Me.LocalFileModified.Name = "LocalFileModified"
        Me.LocalFileModified.ReadOnly = True
        '
        'LocalFileSelected
        '
        Me.LocalFileSelected.DataPropertyName = "LocalFileSelected"
        Me.LocalFileSelected.FillWeight = 50.0!
        Me.LocalFileSelected.HeaderText = ""
        Me.LocalFileSelected.Name = "LocalFileSelected"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(11, 146)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(41, 20)
        Me.Label3.TabIndex = 97
        Me.Label3.Text = "Find"
        '
        'txtFindLocalFile
        '
        Me.txtFindLocalFile.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.txtFindLocalFile.Location = New System.Drawing.Point(64, 144)
        Me.txtFindLocalFile.Name = "txtFindLocalFile"
        Me.txtFindLocalFile.Size = New System.Drawing.Size(226, 27)
        Me.txtFindLocalFile.TabIndex = 0
        '
        'txtFindRemoteFile
        '
        Me.txtFindRemoteFile.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.txtFindRemoteFile.Location = New System.Drawing.Point(51, 0)
        Me.txtFindRemoteFile.Name = "txtFindRemoteFile"
        Me.txtFindRemoteFile.Size = New System.Drawing.Size(235, 27)
        Me.txtFindRemoteFile.TabIndex = 0
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(3, 2)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(41, 20)
        Me.Label2.TabIndex = 99
        Me.Label2.Text = "Find"
        '
        'pnlCustomDirectory
        '
        Me.pnlCustomDirectory.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlCustomDirectory.Controls.Add(Me.btnDirectoryCancel)
        Me.pnlCustomDirectory.Controls.Add(Me.btnDirectoryDelLine)
        Me.pnlCustomDirectory.Controls.Add(Me.btnDirectoryAddLine)
        Me.pnlCustomDirectory.Controls.Add(Me.Label11)
        Me.pnlCustomDirectory.Controls.Add(Me.btnDirectorySave)
        Me.pnlCustomDirectory.Controls.Add(Me.dgDirectoryList)
        Me.pnlCustomDirectory.Location = New System.Drawing.Point(3, 3)
        Me.pnlCustomDirectory.Name = "pnlCustomDirectory"
        Me.pnlCustomDirectory.Size = New System.Drawing.Size(22, 461)
        Me.pnlCustomDirectory.TabIndex = 101
        Me.pnlCustomDirectory.Visible = False
        '
        'btnDirectoryCancel
        '
        Me.btnDirectoryCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDirectoryCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnDirectoryCancel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnDirectoryCancel.Location = New System.Drawing.Point(-220, 411)
        Me.btnDirectoryCancel.Margin = New System.Windows.Forms.Padding(4)
        Me.btnDirectoryCancel.Name = "btnDirectoryCancel"
        Me.btnDirectoryCancel.Size = New System.Drawing.Size(98, 42)
        Me.btnDirectoryCancel.TabIndex = 204
        Me.btnDirectoryCancel.Text = "Cancel"
        Me.btnDirectoryCancel.UseVisualStyleBackColor = True
        '
        'btnDirectoryDelLine
        '
        Me.btnDirectoryDelLine.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDirectoryDelLine.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.btnDirectoryDelLine.Image = CType(resources.GetObject("btnDirectoryDelLine.Image"), System.Drawing.Image)
        Me.btnDirectoryDelLine.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnDirectoryDelLine.Location = New System.Drawing.Point(-528, 411)
        Me.btnDirectoryDelLine.Margin = New System.Windows.Forms.Padding(4)
        Me.btnDirectoryDelLine.Name = "btnDirectoryDelLine"
        Me.btnDirectoryDelLine.Size = New System.Drawing.Size(91, 42)
        Me.btnDirectoryDelLine.TabIndex = 203
        Me.btnDirectoryDelLine.Text = "Delete"
        Me.btnDirectoryDelLine.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnDirectoryDelLine.UseVisualStyleBackColor = True
        '
        'btnDirectoryAddLine
        '
        Me.btnDirectoryAddLine.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDirectoryAddLine.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.btnDirectoryAddLine.Image = CType(resources.GetObject("btnDirectoryAddLine.Image"), System.Drawing.Image)
        Me.btnDirectoryAddLine.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnDirectoryAddLine.Location = New System.Drawing.Point(-429, 411)
        Me.btnDirectoryAddLine.Margin = New System.Windows.Forms.Padding(4)
        Me.btnDirectoryAddLine.Name = "btnDirectoryAddLine"
        Me.btnDirectoryAddLine.Size = New System.Drawing.Size(106, 42)
        Me.btnDirectoryAddLine.TabIndex = 202
        Me.btnDirectoryAddLine.Text = "Add New"
        Me.btnDirectoryAddLine.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnDirectoryAddLine.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label11.Location = New System.Drawing.Point(4, 9)
        Me.Label11.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(510, 18)
        Me.Label11.TabIndex = 201
        Me.Label11.Text = "Enter a custom remote directory which can have files transfered to and from."
        '
        'btnDirectorySave
        '
        Me.btnDirectorySave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDirectorySave.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnDirectorySave.Image = CType(resources.GetObject("btnDirectorySave.Image"), System.Drawing.Image)
        Me.btnDirectorySave.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnDirectorySave.Location = New System.Drawing.Point(-100, 411)
        Me.btnDirectorySave.Margin = New System.Windows.Forms.Padding(4)
        Me.btnDirectorySave.Name = "btnDirectorySave"
        Me.btnDirectorySave.Size = New System.Drawing.Size(98, 42)
        Me.btnDirectorySave.TabIndex = 200
        Me.btnDirectorySave.Text = "     Save"
        Me.btnDirectorySave.UseVisualStyleBackColor = True
        '
        'dgDirectoryList
        '
        Me.dgDirectoryList.AllowUserToAddRows = False
        Me.dgDirectoryList.AllowUserToDeleteRows = False
        Me.dgDirectoryList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgDirectoryList.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Arial", 9.5!)
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgDirectoryList.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle6
        Me.dgDirectoryList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgDirectoryList.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colRemoteFolderName})
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Arial", 9.5!)
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgDirectoryList.DefaultCellStyle = DataGridViewCellStyle2
        Me.dgDirectoryList.Location = New System.Drawing.Point(7, 43)
        Me.dgDirectoryList.Margin = New System.Windows.Forms.Padding(4)
        Me.dgDirectoryList.Name = "dgDirectoryList"
        DataGridViewCellStyle18.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle18.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle18.Font = New System.Drawing.Font("Arial", 9.5!)
        DataGridViewCellStyle18.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle18.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle18.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle18.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgDirectoryList.RowHeadersDefaultCellStyle = DataGridViewCellStyle18
        Me.dgDirectoryList.RowHeadersWidth = 20
        DataGridViewCellStyle17.Font = New System.Drawing.Font("Arial", 9.5!)
        Me.dgDirectoryList.RowsDefaultCellStyle = DataGridViewCellStyle17
        Me.dgDirectoryList.Size = New System.Drawing.Size(6, 360)
        Me.dgDirectoryList.TabIndex = 199
        '
        'colRemoteFolderName
        '
        Me.colRemoteFolderName.HeaderText = "Remote Directory"
        Me.colRemoteFolderName.Name = "colRemoteFolderName"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.pnlCustomDirectory)
        Me.Panel1.Controls.Add(Me.lblRemoteFilesFound)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Controls.Add(Me.dgvRemoteFiles)
        Me.Panel1.Controls.Add(Me.txtFindRemoteFile)
        Me.Panel1.Location = New System.Drawing.Point(578, 144)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(569, 466)
        Me.Panel1.TabIndex = 103
        '
        'lblRemoteFilesFound
        '
        Me.lblRemoteFilesFound.AutoSize = True
        Me.lblRemoteFilesFound.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRemoteFilesFound.ForeColor = System.Drawing.Color.Gray
        Me.lblRemoteFilesFound.Location = New System.Drawing.Point(303, 6)
        Me.lblRemoteFilesFound.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblRemoteFilesFound.Name = "lblRemoteFilesFound"
        Me.lblRemoteFilesFound.Size = New System.Drawing.Size(55, 17)
        Me.lblRemoteFilesFound.TabIndex = 105
        Me.lblRemoteFilesFound.Text = "Files: 0"
        '
        'lblLocalFilesFound
        '
        Me.lblLocalFilesFound.AutoSize = True
        Me.lblLocalFilesFound.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLocalFilesFound.ForeColor = System.Drawing.Color.Gray
        Me.lblLocalFilesFound.Location = New System.Drawing.Point(307, 150)
        Me.lblLocalFilesFound.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblLocalFilesFound.Name = "lblLocalFilesFound"
        Me.lblLocalFilesFound.Size = New System.Drawing.Size(55, 17)
        Me.lblLocalFilesFound.TabIndex = 104
        Me.lblLocalFilesFound.Text = "Files: 0"
        '
        'picRefreshLocal
        '
        Me.picRefreshLocal.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picRefreshLocal.Image = CType(resources.GetObject("picRefreshLocal.Image"), System.Drawing.Image)
        Me.picRefreshLocal.Location = New System.Drawing.Point(530, 143)
        Me.picRefreshLocal.Margin = New System.Windows.Forms.Padding(4)
        Me.picRefreshLocal.Name = "picRefreshLocal"
        Me.picRefreshLocal.Size = New System.Drawing.Size(30, 30)
        Me.picRefreshLocal.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picRefreshLocal.TabIndex = 102
        Me.picRefreshLocal.TabStop = False
        '
        'RemoteFileManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(120.0!, 120.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.BackColor = System.Drawing.Color.Gainsboro
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.lblLocalFilesFound)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.picRefreshLocal)
        Me.Controls.Add(Me.txtFindLocalFile)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.dgvLocalFiles)
        Me.Controls.Add(Me.pnlButtons)
        Me.Controls.Add(Me.prgFileManager)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.pnlConnect)
        Me.Controls.Add(Me.pnlCaption)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "RemoteFileManager"
        Me.Padding = New System.Windows.Forms.Padding(0, 0, 0, 2)
        Me.Size = New System.Drawing.Size(1163, 725)
        Me.pnlCaption.ResumeLayout(False)
        Me.pnlCaption.PerformLayout()
        CType(Me.picCaption, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlConnect.ResumeLayout(False)
        Me.pnlConnect.PerformLayout()
        CType(Me.picAddCustomFolder, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picSelectFolder, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvRemoteFiles, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picRemoteUnCheck, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picRemoteCheck, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picLocalUnCheck, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picLocalCheck, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlButtons.ResumeLayout(False)
        CType(Me.dgvLocalFiles, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlCustomDirectory.ResumeLayout(False)
        Me.pnlCustomDirectory.PerformLayout()
        CType(Me.dgDirectoryList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.picRefreshLocal, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents pnlCaption As System.Windows.Forms.Panel
    Friend WithEvents picCaption As System.Windows.Forms.PictureBox
    Friend WithEvents lblCaption As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents pnlConnect As System.Windows.Forms.Panel
    Friend WithEvents btnConnect As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents txtDB As System.Windows.Forms.Label
    Friend WithEvents lblServerIP As System.Windows.Forms.Label
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents dlgLocalFolderBrowser As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents dgvRemoteFiles As System.Windows.Forms.DataGridView
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents pnlButtons As System.Windows.Forms.Panel
    Friend WithEvents btnDeleteLocal As System.Windows.Forms.Button
    Friend WithEvents picRemoteUnCheck As System.Windows.Forms.PictureBox
    Friend WithEvents picRemoteCheck As System.Windows.Forms.PictureBox
    Friend WithEvents picLocalUnCheck As System.Windows.Forms.PictureBox
    Friend WithEvents picLocalCheck As System.Windows.Forms.PictureBox
    Friend WithEvents btnDeleteRemote As System.Windows.Forms.Button
    Friend WithEvents picSelectFolder As System.Windows.Forms.PictureBox
    Friend WithEvents lblLocalFolder As System.Windows.Forms.Label
    Friend WithEvents cmbRemoteFolder As System.Windows.Forms.ComboBox
    Friend WithEvents lblRemoteFolder As System.Windows.Forms.Label
    Friend WithEvents dgvLocalFiles As System.Windows.Forms.DataGridView
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtResize As System.Windows.Forms.TextBox
    Friend WithEvents txtFindLocalFile As System.Windows.Forms.TextBox
    Friend WithEvents txtFindRemoteFile As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents LocalFileModified As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents RemoteFileModified As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents RemoteFileSizeSortValue As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents RemoteFileModifiedSortValue As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents pnlCustomDirectory As System.Windows.Forms.Panel
    Friend WithEvents btnDirectoryDelLine As System.Windows.Forms.Button
    Friend WithEvents btnDirectoryAddLine As System.Windows.Forms.Button
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents btnDirectorySave As System.Windows.Forms.Button
    Friend WithEvents dgDirectoryList As System.Windows.Forms.DataGridView
    Friend WithEvents colRemoteFolderName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents picAddCustomFolder As System.Windows.Forms.PictureBox
    Friend WithEvents btnDirectoryCancel As System.Windows.Forms.Button
    Friend WithEvents picRefreshLocal As System.Windows.Forms.PictureBox
    Friend WithEvents lblRemoteFilesFound As System.Windows.Forms.Label
    Friend WithEvents lblLocalFilesFound As System.Windows.Forms.Label
    Friend WithEvents lblLocalFolderPath As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents prgFileManager As System.Windows.Forms.ProgressBar
    Friend WithEvents RemoteFileName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents RemoteFileSize As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents RemoteFileSelected As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents btnDownLoad As System.Windows.Forms.Button
    Friend WithEvents btnUpload As System.Windows.Forms.Button
    Friend WithEvents LocalFileName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents LocalFileSize As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents LocalFileSelected As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel

End Class
