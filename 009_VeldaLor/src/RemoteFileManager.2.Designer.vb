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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
		Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
		Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
		Me.components = New System.ComponentModel.Container()
		Me.Panel1 = New System.Windows.Forms.GroupBox()
		Me.dgvLocalFiles = New TypeDataGridView.TypeGrid()
		Me.localFileSelected = New System.Windows.Forms.DataGridViewTextBoxColumn()
		Me.localFileName = New System.Windows.Forms.DataGridViewTextBoxColumn()
		Me.LocalFileSize = New System.Windows.Forms.DataGridViewTextBoxColumn()
		Me.LocalDateModified = New System.Windows.Forms.DataGridViewTextBoxColumn()
		Me.lblLocalFolderPath = New System.Windows.Forms.Label()
		Me.cboLocalFilters = New System.Windows.Forms.ComboBox()
		Me.Panel2 = New System.Windows.Forms.GroupBox()
		Me.dgvRemoteFiles = New TypeDataGridView.TypeGrid()
		Me.remoteFileSelected = New System.Windows.Forms.DataGridViewTextBoxColumn()
		Me.remoteFileName = New System.Windows.Forms.DataGridViewTextBoxColumn()
		Me.RemoteFileSize = New System.Windows.Forms.DataGridViewTextBoxColumn()
		Me.RemoteDateModified = New System.Windows.Forms.DataGridViewTextBoxColumn()
		Me.Label3 = New System.Windows.Forms.Label()
		Me.DocumentTypeBindingSource = New System.Windows.Forms.BindingSource(Me.components)
		Me.ButtonPanel = New System.Windows.Forms.Panel()
		Me.btnDownload = New System.Windows.Forms.Button()
		Me.btnExportLocal = New System.Windows.Forms.Button()
		Me.btnExportRemote = New System.Windows.Forms.Button()
		Me.btnUpload = New System.Windows.Forms.Button()
		Me.cboRemoteFilters = New System.Windows.Forms.ComboBox()
		Me.Label4 = New System.Windows.Forms.Label()
		Me.lblStatus = New System.Windows.Forms.Label()
		Me.prgFileManager = New System.Windows.Forms.ProgressBar()
		Me.splitFileManager = New RalreNor.SplitPanel()
		Me.Panel1.SuspendLayout()
		CType(Me.dgvLocalFiles, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.Panel2.SuspendLayout()
		CType(Me.dgvRemoteFiles, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(Me.DocumentTypeBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.ButtonPanel.SuspendLayout()
		Me.SuspendLayout()
		'
		'Panel1
		'
		Me.Panel1.Controls.Add(Me.dgvLocalFiles)
		Me.Panel1.Controls.Add(Me.lblLocalFolderPath)
		Me.Panel1.Controls.Add(Me.cboLocalFilters)
		Me.Panel1.Dock = System.Windows.Forms.DockStyle.Left
		Me.Panel1.Location = New System.Drawing.Point(0, 0)
		Me.Panel1.Name = "Panel1"
		Me.Panel1.Size = New System.Drawing.Size(453, 530)
		Me.Panel1.TabIndex = 0
		Me.Panel1.TabStop = False
		'
		'dgvLocalFiles
		'
		Me.dgvLocalFiles.AllowUserToAddRows = False
		Me.dgvLocalFiles.AllowUserToDeleteRows = False
		Me.dgvLocalFiles.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.dgvLocalFiles.ColumnHeadersHeight = 21
		Me.dgvLocalFiles.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.localFileSelected, Me.localFileName, Me.LocalFileSize, Me.LocalDateModified})
		Me.dgvLocalFiles.Dock = System.Windows.Forms.DockStyle.Bottom
		Me.dgvLocalFiles.Location = New System.Drawing.Point(0, 45)
		Me.dgvLocalFiles.Name = "dgvLocalFiles"
		Me.dgvLocalFiles.RowHeadersVisible = False
		Me.dgvLocalFiles.Size = New System.Drawing.Size(453, 482)
		Me.dgvLocalFiles.TabIndex = 1
		'
		'localFileSelected
		'
		Me.localFileSelected.HeaderText = "Selected"
		Me.localFileSelected.Name = "localFileSelected"
		Me.localFileSelected.Width = 50
		'
		'localFileName
		'
		Me.localFileName.HeaderText = "File Name"
		Me.localFileName.Name = "localFileName"
		Me.localFileName.ReadOnly = True
		Me.localFileName.Width = 250
		'
		'LocalFileSize
		'
		DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
		Me.LocalFileSize.DefaultCellStyle = DataGridViewCellStyle1
		Me.LocalFileSize.HeaderText = "Size"
		Me.LocalFileSize.Name = "LocalFileSize"
		Me.LocalFileSize.ReadOnly = True
		'
		'LocalDateModified
		'
		Me.LocalDateModified.HeaderText = "Last Modified"
		Me.LocalDateModified.Name = "LocalDateModified"
		Me.LocalDateModified.ReadOnly = True
		Me.LocalDateModified.Width = 130
		'
		'lblLocalFolderPath
		'
		Me.lblLocalFolderPath.AllowDrop = True
		Me.lblLocalFolderPath.BackColor = System.Drawing.Color.Wheat
		Me.lblLocalFolderPath.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.lblLocalFolderPath.Dock = System.Windows.Forms.DockStyle.Top
		Me.lblLocalFolderPath.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblLocalFolderPath.Location = New System.Drawing.Point(0, 0)
		Me.lblLocalFolderPath.Name = "lblLocalFolderPath"
		Me.lblLocalFolderPath.Size = New System.Drawing.Size(453, 19)
		Me.lblLocalFolderPath.TabIndex = 2
		Me.lblLocalFolderPath.Text = "LocalFolder"
		Me.lblLocalFolderPath.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'cboLocalFilters
		'
		Me.cboLocalFilters.FormattingEnabled = True
		Me.cboLocalFilters.Items.AddRange(New Object() {"*.*", "*.pdf", "*.doc,*.docx", "*.jpeg", "*.gif", "*.png", "*.html", "*.xml,*.xlsx"})
		Me.cboLocalFilters.Location = New System.Drawing.Point(116, 17)
		Me.cboLocalFilters.Name = "cboLocalFilters"
		Me.cboLocalFilters.Size = New System.Drawing.Size(243, 21)
		Me.cboLocalFilters.TabIndex = 0
		'
		'Panel2
		'
		Me.Panel2.Controls.Add(Me.dgvRemoteFiles)
		Me.Panel2.Controls.Add(Me.Label3)
		Me.Panel2.Dock = System.Windows.Forms.DockStyle.Fill
		Me.Panel2.Location = New System.Drawing.Point(459, 0)
		Me.Panel2.Name = "Panel2"
		Me.Panel2.Size = New System.Drawing.Size(459, 530)
		Me.Panel2.TabIndex = 1
		Me.Panel2.TabStop = False
		'
		'dgvRemoteFiles
		'
		Me.dgvRemoteFiles.AllowUserToAddRows = False
		Me.dgvRemoteFiles.AllowUserToDeleteRows = False
		Me.dgvRemoteFiles.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.dgvRemoteFiles.ColumnHeadersHeight = 21
		Me.dgvRemoteFiles.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.remoteFileSelected, Me.remoteFileName, Me.RemoteFileSize, Me.RemoteDateModified})
		Me.dgvRemoteFiles.Dock = System.Windows.Forms.DockStyle.Bottom
		Me.dgvRemoteFiles.Location = New System.Drawing.Point(0, 45)
		Me.dgvRemoteFiles.Name = "dgvRemoteFiles"
		Me.dgvRemoteFiles.RowHeadersVisible = False
		Me.dgvRemoteFiles.Size = New System.Drawing.Size(459, 485)
		Me.dgvRemoteFiles.TabIndex = 3
		'
		'remoteFileSelected
		'
		Me.remoteFileSelected.HeaderText = "Selected"
		Me.remoteFileSelected.Name = "remoteFileSelected"
		Me.remoteFileSelected.Width = 50
		'
		'remoteFileName
		'
		Me.remoteFileName.HeaderText = "File Name"
		Me.remoteFileName.Name = "remoteFileName"
		Me.remoteFileName.ReadOnly = True
		Me.remoteFileName.Width = 250
		'
		'RemoteFileSize
		'
		DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
		Me.RemoteFileSize.DefaultCellStyle = DataGridViewCellStyle2
		Me.RemoteFileSize.HeaderText = "Size"
		Me.RemoteFileSize.Name = "RemoteFileSize"
		Me.RemoteFileSize.ReadOnly = True
		'
		'RemoteDateModified
		'
		Me.RemoteDateModified.HeaderText = "Last Modified"
		Me.RemoteDateModified.Name = "RemoteDateModified"
		Me.RemoteDateModified.ReadOnly = True
		Me.RemoteDateModified.Width = 130
		'
		'Label3
		'
		Me.Label3.AllowDrop = True
		Me.Label3.BackColor = System.Drawing.Color.Wheat
		Me.Label3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Label3.Dock = System.Windows.Forms.DockStyle.Top
		Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label3.Location = New System.Drawing.Point(0, 0)
		Me.Label3.Name = "Label3"
		Me.Label3.Size = New System.Drawing.Size(459, 19)
		Me.Label3.TabIndex = 2
		Me.Label3.Text = "Remote Folder"
		Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'DocumentTypeBindingSource
		'
		Me.DocumentTypeBindingSource.AllowNew = True
		Me.DocumentTypeBindingSource.DataMember = "DocumentType"
		'
		'ButtonPanel
		'
		Me.ButtonPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.ButtonPanel.Controls.Add(Me.btnDownload)
		Me.ButtonPanel.Controls.Add(Me.btnExportLocal)
		Me.ButtonPanel.Controls.Add(Me.btnExportRemote)
		Me.ButtonPanel.Controls.Add(Me.btnUpload)
		Me.ButtonPanel.Controls.Add(Me.cboRemoteFilters)
		Me.ButtonPanel.Controls.Add(Me.Label4)
		Me.ButtonPanel.Dock = System.Windows.Forms.DockStyle.Bottom
		Me.ButtonPanel.Location = New System.Drawing.Point(0, 485)
		Me.ButtonPanel.Name = "ButtonPanel"
		Me.ButtonPanel.Size = New System.Drawing.Size(459, 45)
		Me.ButtonPanel.TabIndex = 2
		'
		'btnDownload
		'
		Me.btnDownload.Location = New System.Drawing.Point(19, 14)
		Me.btnDownload.Name = "btnDownload"
		Me.btnDownload.Size = New System.Drawing.Size(98, 25)
		Me.btnDownload.TabIndex = 39
		Me.btnDownload.Text = "<--Download"
		Me.btnDownload.UseVisualStyleBackColor = True
		'
		'btnExportLocal
		'
		Me.btnExportLocal.Enabled = False
		Me.btnExportLocal.Location = New System.Drawing.Point(224, 14)
		Me.btnExportLocal.Name = "btnExportLocal"
		Me.btnExportLocal.Size = New System.Drawing.Size(98, 25)
		Me.btnExportLocal.TabIndex = 40
		Me.btnExportLocal.Text = "Export to Excel"
		Me.btnExportLocal.UseVisualStyleBackColor = True
		Me.btnExportLocal.Visible = False
		'
		'btnExportRemote
		'
		Me.btnExportRemote.Enabled = False
		Me.btnExportRemote.Location = New System.Drawing.Point(240, 11)
		Me.btnExportRemote.Name = "btnExportRemote"
		Me.btnExportRemote.Size = New System.Drawing.Size(98, 25)
		Me.btnExportRemote.TabIndex = 37
		Me.btnExportRemote.Text = "Export to Excel"
		Me.btnExportRemote.UseVisualStyleBackColor = True
		Me.btnExportRemote.Visible = False
		'
		'btnUpload
		'
		Me.btnUpload.Location = New System.Drawing.Point(123, 14)
		Me.btnUpload.Name = "btnUpload"
		Me.btnUpload.Size = New System.Drawing.Size(98, 25)
		Me.btnUpload.TabIndex = 38
		Me.btnUpload.Text = "Upload-->"
		Me.btnUpload.UseVisualStyleBackColor = True
		'
		'cboRemoteFilters
		'
		Me.cboRemoteFilters.FormattingEnabled = True
		Me.cboRemoteFilters.Items.AddRange(New Object() {"*.*", "*.pdf", "*.doc,*.docx", "*.jpeg", "*.gif", "*.png", "*.html", "*.xml,*.xlsx"})
		Me.cboRemoteFilters.Location = New System.Drawing.Point(165, 174)
		Me.cboRemoteFilters.Name = "cboRemoteFilters"
		Me.cboRemoteFilters.Size = New System.Drawing.Size(150, 21)
		Me.cboRemoteFilters.TabIndex = 36
		'
		'Label4
		'
		Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label4.Location = New System.Drawing.Point(52, 177)
		Me.Label4.Name = "Label4"
		Me.Label4.Size = New System.Drawing.Size(99, 18)
		Me.Label4.TabIndex = 33
		Me.Label4.Text = "Filter Remote :"
		Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		'
		'lblStatus
		'
		Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
		Me.lblStatus.Location = New System.Drawing.Point(0, 557)
		Me.lblStatus.Name = "lblStatus"
		Me.lblStatus.Size = New System.Drawing.Size(918, 25)
		Me.lblStatus.TabIndex = 4
		'
		'prgFileManager
		'
		Me.prgFileManager.BackColor = System.Drawing.Color.LightYellow
		Me.prgFileManager.Dock = System.Windows.Forms.DockStyle.Bottom
		Me.prgFileManager.Enabled = False
		Me.prgFileManager.Location = New System.Drawing.Point(0, 554)
		Me.prgFileManager.Name = "prgFileManager"
		Me.prgFileManager.Size = New System.Drawing.Size(918, 3)
		Me.prgFileManager.Style = System.Windows.Forms.ProgressBarStyle.Continuous
		Me.prgFileManager.TabIndex = 5
		'
		'splitFileManager
		'
		Me.splitFileManager.BackColor = System.Drawing.Color.Silver
		Me.splitFileManager.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.splitFileManager.Cursor = System.Windows.Forms.Cursors.SizeWE
		Me.splitFileManager.Dock = System.Windows.Forms.DockStyle.Left
		Me.splitFileManager.Location = New System.Drawing.Point(453, 0)
		Me.splitFileManager.Name = "splitFileManager"
		Me.splitFileManager.Size = New System.Drawing.Size(6, 530)
		Me.splitFileManager.TabIndex = 6
		'
		'RemoteFileManager
		'
		Me.Controls.Add(Me.Panel2)
		Me.Controls.Add(Me.splitFileManager)
		Me.Controls.Add(Me.Panel1)
		Me.Controls.Add(Me.prgFileManager)
		Me.Controls.Add(Me.lblStatus)
		Me.Controls.Add(Me.ButtonPanel)
		Me.Name = "RemoteFileManager"
		Me.Size = New System.Drawing.Size(918, 582)
		Me.Panel1.ResumeLayout(False)
		CType(Me.dgvLocalFiles, System.ComponentModel.ISupportInitialize).EndInit()
		Me.Panel2.ResumeLayout(False)
		CType(Me.dgvRemoteFiles, System.ComponentModel.ISupportInitialize).EndInit()
		CType(Me.DocumentTypeBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ButtonPanel.ResumeLayout(False)
		Me.ResumeLayout(False)

	End Sub
	Private WithEvents Panel1 As GroupBox
    Private WithEvents Panel2 As GroupBox
    Private WithEvents lblLocalFolderPath As Label
	Private WithEvents cboLocalFilters As ComboBox
	Private WithEvents Label3 As Label
    Private WithEvents ButtonPanel As Panel
    Private WithEvents btnDownload As Button
    Private WithEvents btnExportLocal As Button
    Private WithEvents btnExportRemote As Button
    Private WithEvents btnUpload As Button
    Private WithEvents Label4 As Label
	Private WithEvents lblStatus As Label
    Private WithEvents prgFileManager As ProgressBar
	Private WithEvents DocumentTypeBindingSource As BindingSource
    Private WithEvents splitFileManager As RalreNor.SplitPanel
	Private WithEvents cboRemoteFilters As ComboBox
	Private WithEvents localFileSelected As DataGridViewTextBoxColumn
	Private WithEvents localFileName As DataGridViewTextBoxColumn
	Private WithEvents LocalFileSize As DataGridViewTextBoxColumn
	Private WithEvents LocalDateModified As DataGridViewTextBoxColumn
	Private WithEvents remoteFileSelected As DataGridViewTextBoxColumn
	Private WithEvents remoteFileName As DataGridViewTextBoxColumn
	Private WithEvents RemoteFileSize As DataGridViewTextBoxColumn
	Private WithEvents RemoteDateModified As DataGridViewTextBoxColumn
End Class
