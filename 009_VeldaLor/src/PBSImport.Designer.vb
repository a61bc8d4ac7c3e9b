Partial Class PBSImport
    Inherits System.Windows.Forms.UserControl

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PBSImport))
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle12 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.pnlUpdateBox = New System.Windows.Forms.Panel()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.lblUpdateCount = New System.Windows.Forms.Label()
        Me.picCloseUpdate = New System.Windows.Forms.PictureBox()
        Me.txtAllCnt = New System.Windows.Forms.TextBox()
        Me.txtAddCnt = New System.Windows.Forms.TextBox()
        Me.txtEditCnt = New System.Windows.Forms.TextBox()
        Me.lblSkipped = New System.Windows.Forms.Label()
        Me.btnAll = New System.Windows.Forms.Button()
        Me.btnNewOnly = New System.Windows.Forms.Button()
        Me.btnEditOnly = New System.Windows.Forms.Button()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.pnlUpdate = New System.Windows.Forms.Panel()
        Me.pnlUpdateOversizeWarn = New System.Windows.Forms.Panel()
        Me.lblUpdateOversizeWarn = New System.Windows.Forms.Label()
        Me.lnkExport = New System.Windows.Forms.LinkLabel()
        Me.pnlArea = New System.Windows.Forms.Panel()
        Me.cboArea = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.dgData = New System.Windows.Forms.DataGridView()
        Me.lnkLoadXLS = New System.Windows.Forms.LinkLabel()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblBusiness = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblFileName = New System.Windows.Forms.Label()
        Me.cboType = New System.Windows.Forms.ComboBox()
        Me.lblDBLcn = New System.Windows.Forms.Label()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.picHelpLink = New System.Windows.Forms.PictureBox()
        Me.cboFilter = New System.Windows.Forms.ComboBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.RichTextBox1 = New System.Windows.Forms.RichTextBox()
        Me.pnlFloatingMsg = New System.Windows.Forms.Panel()
        Me.txtMsgLine2 = New System.Windows.Forms.TextBox()
        Me.txtMsgLine1 = New System.Windows.Forms.TextBox()
        Me.pnlFiltering = New System.Windows.Forms.Panel()
        Me.txtFreeFilter = New System.Windows.Forms.TextBox()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.pnlUpdateBox.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        CType(Me.picCloseUpdate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlUpdate.SuspendLayout()
        Me.pnlUpdateOversizeWarn.SuspendLayout()
        Me.pnlArea.SuspendLayout()
        CType(Me.dgData, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.StatusStrip1.SuspendLayout()
        CType(Me.picHelpLink, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlFloatingMsg.SuspendLayout()
        Me.pnlFiltering.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlUpdateBox
        '
        Me.pnlUpdateBox.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.pnlUpdateBox.BackColor = System.Drawing.Color.WhiteSmoke
        Me.pnlUpdateBox.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.pnlUpdateBox.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlUpdateBox.Controls.Add(Me.GroupBox2)
        Me.pnlUpdateBox.Controls.Add(Me.GroupBox1)
        Me.pnlUpdateBox.Location = New System.Drawing.Point(-295, 91)
        Me.pnlUpdateBox.Margin = New System.Windows.Forms.Padding(2)
        Me.pnlUpdateBox.Name = "pnlUpdateBox"
        Me.pnlUpdateBox.Size = New System.Drawing.Size(596, 406)
        Me.pnlUpdateBox.TabIndex = 27
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label8)
        Me.GroupBox2.Controls.Add(Me.Label10)
        Me.GroupBox2.Controls.Add(Me.Label11)
        Me.GroupBox2.Location = New System.Drawing.Point(10, 298)
        Me.GroupBox2.Margin = New System.Windows.Forms.Padding(2)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Padding = New System.Windows.Forms.Padding(2)
        Me.GroupBox2.Size = New System.Drawing.Size(576, 100)
        Me.GroupBox2.TabIndex = 15
        Me.GroupBox2.TabStop = False
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label8.ForeColor = System.Drawing.Color.Gray
        Me.Label8.Location = New System.Drawing.Point(8, 66)
        Me.Label8.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(431, 18)
        Me.Label8.TabIndex = 14
        Me.Label8.Text = "- All Records will update existing records and insert new records." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label10.ForeColor = System.Drawing.Color.Gray
        Me.Label10.Location = New System.Drawing.Point(8, 42)
        Me.Label10.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(513, 18)
        Me.Label10.TabIndex = 13
        Me.Label10.Text = "- New Records will only insert new records - existing matches will be ignored." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.Label11.ForeColor = System.Drawing.Color.Gray
        Me.Label11.Location = New System.Drawing.Point(8, 18)
        Me.Label11.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(444, 18)
        Me.Label11.TabIndex = 12
        Me.Label11.Text = "- Existing Records will only update entries that have been matched." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lblUpdateCount)
        Me.GroupBox1.Controls.Add(Me.picCloseUpdate)
        Me.GroupBox1.Controls.Add(Me.txtAllCnt)
        Me.GroupBox1.Controls.Add(Me.txtAddCnt)
        Me.GroupBox1.Controls.Add(Me.txtEditCnt)
        Me.GroupBox1.Controls.Add(Me.lblSkipped)
        Me.GroupBox1.Controls.Add(Me.btnAll)
        Me.GroupBox1.Controls.Add(Me.btnNewOnly)
        Me.GroupBox1.Controls.Add(Me.btnEditOnly)
        Me.GroupBox1.Controls.Add(Me.Label12)
        Me.GroupBox1.Location = New System.Drawing.Point(10, 5)
        Me.GroupBox1.Margin = New System.Windows.Forms.Padding(2)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Padding = New System.Windows.Forms.Padding(2)
        Me.GroupBox1.Size = New System.Drawing.Size(576, 286)
        Me.GroupBox1.TabIndex = 14
        Me.GroupBox1.TabStop = False
        '
        'lblUpdateCount
        '
        Me.lblUpdateCount.AutoSize = True
        Me.lblUpdateCount.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.lblUpdateCount.ForeColor = System.Drawing.Color.MediumBlue
        Me.lblUpdateCount.Location = New System.Drawing.Point(345, 251)
        Me.lblUpdateCount.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblUpdateCount.Name = "lblUpdateCount"
        Me.lblUpdateCount.Size = New System.Drawing.Size(151, 25)
        Me.lblUpdateCount.TabIndex = 13
        Me.lblUpdateCount.Text = "Updating: .........."
        Me.lblUpdateCount.Visible = False
        '
        'picCloseUpdate
        '
        Me.picCloseUpdate.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picCloseUpdate.Image = CType(resources.GetObject("picCloseUpdate.Image"), System.Drawing.Image)
        Me.picCloseUpdate.Location = New System.Drawing.Point(540, 10)
        Me.picCloseUpdate.Name = "picCloseUpdate"
        Me.picCloseUpdate.Size = New System.Drawing.Size(32, 32)
        Me.picCloseUpdate.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picCloseUpdate.TabIndex = 12
        Me.picCloseUpdate.TabStop = False
        '
        'txtAllCnt
        '
        Me.txtAllCnt.BackColor = System.Drawing.Color.WhiteSmoke
        Me.txtAllCnt.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtAllCnt.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtAllCnt.Location = New System.Drawing.Point(404, 191)
        Me.txtAllCnt.Margin = New System.Windows.Forms.Padding(2)
        Me.txtAllCnt.Name = "txtAllCnt"
        Me.txtAllCnt.ReadOnly = True
        Me.txtAllCnt.Size = New System.Drawing.Size(141, 17)
        Me.txtAllCnt.TabIndex = 11
        Me.txtAllCnt.Text = "...."
        Me.txtAllCnt.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtAddCnt
        '
        Me.txtAddCnt.BackColor = System.Drawing.Color.WhiteSmoke
        Me.txtAddCnt.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtAddCnt.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtAddCnt.Location = New System.Drawing.Point(219, 191)
        Me.txtAddCnt.Margin = New System.Windows.Forms.Padding(2)
        Me.txtAddCnt.Name = "txtAddCnt"
        Me.txtAddCnt.ReadOnly = True
        Me.txtAddCnt.Size = New System.Drawing.Size(141, 17)
        Me.txtAddCnt.TabIndex = 10
        Me.txtAddCnt.Text = "...."
        Me.txtAddCnt.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtEditCnt
        '
        Me.txtEditCnt.BackColor = System.Drawing.Color.WhiteSmoke
        Me.txtEditCnt.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtEditCnt.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtEditCnt.Location = New System.Drawing.Point(34, 191)
        Me.txtEditCnt.Margin = New System.Windows.Forms.Padding(2)
        Me.txtEditCnt.Name = "txtEditCnt"
        Me.txtEditCnt.ReadOnly = True
        Me.txtEditCnt.Size = New System.Drawing.Size(141, 17)
        Me.txtEditCnt.TabIndex = 9
        Me.txtEditCnt.Text = "...."
        Me.txtEditCnt.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblSkipped
        '
        Me.lblSkipped.AutoSize = True
        Me.lblSkipped.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.lblSkipped.Location = New System.Drawing.Point(8, 258)
        Me.lblSkipped.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblSkipped.Name = "lblSkipped"
        Me.lblSkipped.Size = New System.Drawing.Size(142, 18)
        Me.lblSkipped.TabIndex = 5
        Me.lblSkipped.Text = "Skipped Records: ..."
        '
        'btnAll
        '
        Me.btnAll.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnAll.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.btnAll.Location = New System.Drawing.Point(404, 88)
        Me.btnAll.Margin = New System.Windows.Forms.Padding(2)
        Me.btnAll.Name = "btnAll"
        Me.btnAll.Size = New System.Drawing.Size(141, 92)
        Me.btnAll.TabIndex = 3
        Me.btnAll.Text = "All Records"
        Me.btnAll.UseVisualStyleBackColor = True
        '
        'btnNewOnly
        '
        Me.btnNewOnly.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnNewOnly.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.btnNewOnly.Location = New System.Drawing.Point(219, 88)
        Me.btnNewOnly.Margin = New System.Windows.Forms.Padding(2)
        Me.btnNewOnly.Name = "btnNewOnly"
        Me.btnNewOnly.Size = New System.Drawing.Size(141, 92)
        Me.btnNewOnly.TabIndex = 2
        Me.btnNewOnly.Text = "New Records Only"
        Me.btnNewOnly.UseVisualStyleBackColor = True
        '
        'btnEditOnly
        '
        Me.btnEditOnly.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnEditOnly.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.btnEditOnly.Location = New System.Drawing.Point(34, 88)
        Me.btnEditOnly.Margin = New System.Windows.Forms.Padding(2)
        Me.btnEditOnly.Name = "btnEditOnly"
        Me.btnEditOnly.Size = New System.Drawing.Size(141, 92)
        Me.btnEditOnly.TabIndex = 1
        Me.btnEditOnly.Text = "Existing Records Only"
        Me.btnEditOnly.UseVisualStyleBackColor = True
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.Label12.ForeColor = System.Drawing.Color.MediumBlue
        Me.Label12.Location = New System.Drawing.Point(16, 30)
        Me.Label12.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(206, 25)
        Me.Label12.TabIndex = 0
        Me.Label12.Text = "Select Update Method"
        '
        'pnlUpdate
        '
        Me.pnlUpdate.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.pnlUpdate.BackgroundImage = CType(resources.GetObject("pnlUpdate.BackgroundImage"), System.Drawing.Image)
        Me.pnlUpdate.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlUpdate.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlUpdate.Controls.Add(Me.pnlUpdateOversizeWarn)
        Me.pnlUpdate.Controls.Add(Me.pnlUpdateBox)
        Me.pnlUpdate.Location = New System.Drawing.Point(0, 0)
        Me.pnlUpdate.Margin = New System.Windows.Forms.Padding(2)
        Me.pnlUpdate.Name = "pnlUpdate"
        Me.pnlUpdate.Size = New System.Drawing.Size(10, 593)
        Me.pnlUpdate.TabIndex = 98
        Me.pnlUpdate.Visible = False
        '
        'pnlUpdateOversizeWarn
        '
        Me.pnlUpdateOversizeWarn.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.pnlUpdateOversizeWarn.BackColor = System.Drawing.Color.Yellow
        Me.pnlUpdateOversizeWarn.Controls.Add(Me.lblUpdateOversizeWarn)
        Me.pnlUpdateOversizeWarn.Cursor = System.Windows.Forms.Cursors.Hand
        Me.pnlUpdateOversizeWarn.Location = New System.Drawing.Point(-295, 58)
        Me.pnlUpdateOversizeWarn.Name = "pnlUpdateOversizeWarn"
        Me.pnlUpdateOversizeWarn.Size = New System.Drawing.Size(596, 28)
        Me.pnlUpdateOversizeWarn.TabIndex = 29
        Me.pnlUpdateOversizeWarn.Visible = False
        '
        'lblUpdateOversizeWarn
        '
        Me.lblUpdateOversizeWarn.AutoSize = True
        Me.lblUpdateOversizeWarn.BackColor = System.Drawing.Color.Yellow
        Me.lblUpdateOversizeWarn.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblUpdateOversizeWarn.Font = New System.Drawing.Font("Arial", 10.5!, System.Drawing.FontStyle.Underline)
        Me.lblUpdateOversizeWarn.ForeColor = System.Drawing.Color.Blue
        Me.lblUpdateOversizeWarn.Location = New System.Drawing.Point(187, 4)
        Me.lblUpdateOversizeWarn.Name = "lblUpdateOversizeWarn"
        Me.lblUpdateOversizeWarn.Size = New System.Drawing.Size(222, 21)
        Me.lblUpdateOversizeWarn.TabIndex = 28
        Me.lblUpdateOversizeWarn.Text = "999 fields will be truncated"
        '
        'lnkExport
        '
        Me.lnkExport.AutoSize = True
        Me.lnkExport.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lnkExport.Enabled = False
        Me.lnkExport.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.lnkExport.Location = New System.Drawing.Point(848, 30)
        Me.lnkExport.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lnkExport.Name = "lnkExport"
        Me.lnkExport.Size = New System.Drawing.Size(169, 19)
        Me.lnkExport.TabIndex = 97
        Me.lnkExport.TabStop = True
        Me.lnkExport.Text = "Export Table Structure"
        '
        'pnlArea
        '
        Me.pnlArea.Controls.Add(Me.cboArea)
        Me.pnlArea.Controls.Add(Me.Label4)
        Me.pnlArea.Location = New System.Drawing.Point(852, 73)
        Me.pnlArea.Margin = New System.Windows.Forms.Padding(2)
        Me.pnlArea.Name = "pnlArea"
        Me.pnlArea.Size = New System.Drawing.Size(22, 46)
        Me.pnlArea.TabIndex = 95
        Me.pnlArea.Visible = False
        '
        'cboArea
        '
        Me.cboArea.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cboArea.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboArea.Font = New System.Drawing.Font("Arial", 11.0!)
        Me.cboArea.FormattingEnabled = True
        Me.cboArea.Location = New System.Drawing.Point(84, 12)
        Me.cboArea.Margin = New System.Windows.Forms.Padding(2, 4, 2, 4)
        Me.cboArea.Name = "cboArea"
        Me.cboArea.Size = New System.Drawing.Size(146, 29)
        Me.cboArea.TabIndex = 51
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.Label4.ForeColor = System.Drawing.Color.DimGray
        Me.Label4.Location = New System.Drawing.Point(11, 16)
        Me.Label4.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(62, 19)
        Me.Label4.TabIndex = 52
        Me.Label4.Text = "Branch"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.Label1.ForeColor = System.Drawing.Color.DimGray
        Me.Label1.Location = New System.Drawing.Point(440, 29)
        Me.Label1.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(118, 19)
        Me.Label1.TabIndex = 87
        Me.Label1.Text = "Table Structure"
        '
        'btnUpdate
        '
        Me.btnUpdate.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnUpdate.Enabled = False
        Me.btnUpdate.Font = New System.Drawing.Font("Arial", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnUpdate.Image = CType(resources.GetObject("btnUpdate.Image"), System.Drawing.Image)
        Me.btnUpdate.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnUpdate.Location = New System.Drawing.Point(928, 81)
        Me.btnUpdate.Margin = New System.Windows.Forms.Padding(2)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(119, 38)
        Me.btnUpdate.TabIndex = 89
        Me.btnUpdate.Text = "Update  "
        Me.btnUpdate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'dgData
        '
        Me.dgData.AllowUserToAddRows = False
        Me.dgData.AllowUserToDeleteRows = False
        Me.dgData.AllowUserToOrderColumns = True
        DataGridViewCellStyle10.BackColor = System.Drawing.Color.WhiteSmoke
        DataGridViewCellStyle10.SelectionBackColor = System.Drawing.Color.Silver
        DataGridViewCellStyle10.SelectionForeColor = System.Drawing.Color.Black
        Me.dgData.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle10
        Me.dgData.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        DataGridViewCellStyle11.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle11.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle11.Font = New System.Drawing.Font("Arial", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle11.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle11.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle11.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle11.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgData.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle11
        Me.dgData.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgData.Location = New System.Drawing.Point(12, 133)
        Me.dgData.Margin = New System.Windows.Forms.Padding(2, 4, 2, 4)
        Me.dgData.Name = "dgData"
        Me.dgData.RowHeadersWidth = 22
        DataGridViewCellStyle12.Font = New System.Drawing.Font("Arial", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle12.SelectionBackColor = System.Drawing.Color.Silver
        DataGridViewCellStyle12.SelectionForeColor = System.Drawing.Color.Black
        Me.dgData.RowsDefaultCellStyle = DataGridViewCellStyle12
        Me.dgData.Size = New System.Drawing.Size(1040, 395)
        Me.dgData.TabIndex = 85
        '
        'lnkLoadXLS
        '
        Me.lnkLoadXLS.AutoSize = True
        Me.lnkLoadXLS.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lnkLoadXLS.Enabled = False
        Me.lnkLoadXLS.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.lnkLoadXLS.Location = New System.Drawing.Point(440, 79)
        Me.lnkLoadXLS.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lnkLoadXLS.Name = "lnkLoadXLS"
        Me.lnkLoadXLS.Size = New System.Drawing.Size(120, 19)
        Me.lnkLoadXLS.TabIndex = 84
        Me.lnkLoadXLS.TabStop = True
        Me.lnkLoadXLS.Text = "Load Excel File"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Arial", 18.25!)
        Me.Label6.ForeColor = System.Drawing.Color.DodgerBlue
        Me.Label6.Location = New System.Drawing.Point(398, 74)
        Me.Label6.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(41, 35)
        Me.Label6.TabIndex = 83
        Me.Label6.Text = "2."
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(12, 14)
        Me.PictureBox1.Margin = New System.Windows.Forms.Padding(2)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(62, 61)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 90
        Me.PictureBox1.TabStop = False
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.Color.DimGray
        Me.Panel2.Location = New System.Drawing.Point(90, 36)
        Me.Panel2.Margin = New System.Windows.Forms.Padding(2)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(291, 1)
        Me.Panel2.TabIndex = 93
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.Label3.ForeColor = System.Drawing.Color.DimGray
        Me.Label3.Location = New System.Drawing.Point(88, 45)
        Me.Label3.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(281, 34)
        Me.Label3.TabIndex = 92
        Me.Label3.Text = "Use an Excel file to Add or Edit data." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Select the " &
    "table structure then load xls file."
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblBusiness
        '
        Me.lblBusiness.AutoSize = True
        Me.lblBusiness.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.lblBusiness.ForeColor = System.Drawing.Color.DimGray
        Me.lblBusiness.Location = New System.Drawing.Point(88, 10)
        Me.lblBusiness.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblBusiness.Name = "lblBusiness"
        Me.lblBusiness.Size = New System.Drawing.Size(29, 19)
        Me.lblBusiness.TabIndex = 91
        Me.lblBusiness.Text = "...."
        Me.lblBusiness.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Arial", 18.25!)
        Me.Label2.ForeColor = System.Drawing.Color.DodgerBlue
        Me.Label2.Location = New System.Drawing.Point(883, 86)
        Me.Label2.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(41, 35)
        Me.Label2.TabIndex = 88
        Me.Label2.Text = "3."
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Arial", 18.25!)
        Me.Label5.ForeColor = System.Drawing.Color.DodgerBlue
        Me.Label5.Location = New System.Drawing.Point(398, 22)
        Me.Label5.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(41, 35)
        Me.Label5.TabIndex = 82
        Me.Label5.Text = "1."
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'lblStatus
        '
        Me.lblStatus.Font = New System.Drawing.Font("Segoe UI", 11.0!)
        Me.lblStatus.ForeColor = System.Drawing.Color.White
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
        Me.lblStatus.Size = New System.Drawing.Size(24, 25)
        Me.lblStatus.Text = "..."
        '
        'lblFileName
        '
        Me.lblFileName.AutoSize = True
        Me.lblFileName.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFileName.ForeColor = System.Drawing.Color.DimGray
        Me.lblFileName.Location = New System.Drawing.Point(440, 106)
        Me.lblFileName.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblFileName.MinimumSize = New System.Drawing.Size(350, 0)
        Me.lblFileName.Name = "lblFileName"
        Me.lblFileName.Size = New System.Drawing.Size(350, 19)
        Me.lblFileName.TabIndex = 81
        Me.lblFileName.Text = "...."
        '
        'cboType
        '
        Me.cboType.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cboType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboType.Font = New System.Drawing.Font("Arial", 11.0!)
        Me.cboType.FormattingEnabled = True
        Me.cboType.Location = New System.Drawing.Point(574, 25)
        Me.cboType.Margin = New System.Windows.Forms.Padding(2, 4, 2, 4)
        Me.cboType.Name = "cboType"
        Me.cboType.Size = New System.Drawing.Size(265, 29)
        Me.cboType.TabIndex = 80
        '
        'lblDBLcn
        '
        Me.lblDBLcn.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblDBLcn.BackColor = System.Drawing.Color.Navy
        Me.lblDBLcn.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblDBLcn.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.lblDBLcn.ForeColor = System.Drawing.Color.White
        Me.lblDBLcn.Location = New System.Drawing.Point(958, 570)
        Me.lblDBLcn.Margin = New System.Windows.Forms.Padding(0)
        Me.lblDBLcn.Name = "lblDBLcn"
        Me.lblDBLcn.Size = New System.Drawing.Size(97, 18)
        Me.lblDBLcn.TabIndex = 94
        Me.lblDBLcn.Text = "C:\Pbsvb"
        Me.lblDBLcn.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lblDBLcn.Visible = False
        '
        'StatusStrip1
        '
        Me.StatusStrip1.BackColor = System.Drawing.Color.Navy
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 565)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Padding = New System.Windows.Forms.Padding(1, 0, 16, 0)
        Me.StatusStrip1.Size = New System.Drawing.Size(1060, 30)
        Me.StatusStrip1.SizingGrip = False
        Me.StatusStrip1.TabIndex = 86
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'picHelpLink
        '
        Me.picHelpLink.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picHelpLink.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picHelpLink.Image = CType(resources.GetObject("picHelpLink.Image"), System.Drawing.Image)
        Me.picHelpLink.Location = New System.Drawing.Point(1021, 2)
        Me.picHelpLink.Margin = New System.Windows.Forms.Padding(2)
        Me.picHelpLink.Name = "picHelpLink"
        Me.picHelpLink.Size = New System.Drawing.Size(35, 35)
        Me.picHelpLink.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picHelpLink.TabIndex = 99
        Me.picHelpLink.TabStop = False
        '
        'cboFilter
        '
        Me.cboFilter.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cboFilter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFilter.Font = New System.Drawing.Font("Arial", 11.0!)
        Me.cboFilter.FormattingEnabled = True
        Me.cboFilter.Items.AddRange(New Object() {"All Lines", "Added", "Edited", "Over Limit"})
        Me.cboFilter.Location = New System.Drawing.Point(249, 9)
        Me.cboFilter.Margin = New System.Windows.Forms.Padding(2, 4, 2, 4)
        Me.cboFilter.Name = "cboFilter"
        Me.cboFilter.Size = New System.Drawing.Size(120, 29)
        Me.cboFilter.TabIndex = 100
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.Label9.ForeColor = System.Drawing.Color.DimGray
        Me.Label9.Location = New System.Drawing.Point(14, 14)
        Me.Label9.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(45, 19)
        Me.Label9.TabIndex = 101
        Me.Label9.Text = "Filter"
        '
        'RichTextBox1
        '
        Me.RichTextBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RichTextBox1.BackColor = System.Drawing.SystemColors.Control
        Me.RichTextBox1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.RichTextBox1.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Italic)
        Me.RichTextBox1.ForeColor = System.Drawing.Color.DimGray
        Me.RichTextBox1.Location = New System.Drawing.Point(16, 537)
        Me.RichTextBox1.Name = "RichTextBox1"
        Me.RichTextBox1.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.None
        Me.RichTextBox1.Size = New System.Drawing.Size(1036, 18)
        Me.RichTextBox1.TabIndex = 102
        Me.RichTextBox1.Text = "New Lines highlighted in Blue, Edited in Orange, Oversize in Yellow. Use value ""{b" &
    "lank}"" to clear a data field."
        '
        'pnlFloatingMsg
        '
        Me.pnlFloatingMsg.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.pnlFloatingMsg.BackColor = System.Drawing.Color.MidnightBlue
        Me.pnlFloatingMsg.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlFloatingMsg.Controls.Add(Me.txtMsgLine2)
        Me.pnlFloatingMsg.Controls.Add(Me.txtMsgLine1)
        Me.pnlFloatingMsg.Location = New System.Drawing.Point(345, 257)
        Me.pnlFloatingMsg.Name = "pnlFloatingMsg"
        Me.pnlFloatingMsg.Size = New System.Drawing.Size(371, 80)
        Me.pnlFloatingMsg.TabIndex = 30
        Me.pnlFloatingMsg.Visible = False
        '
        'txtMsgLine2
        '
        Me.txtMsgLine2.BackColor = System.Drawing.Color.MidnightBlue
        Me.txtMsgLine2.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtMsgLine2.Font = New System.Drawing.Font("Arial", 12.0!)
        Me.txtMsgLine2.ForeColor = System.Drawing.Color.LemonChiffon
        Me.txtMsgLine2.Location = New System.Drawing.Point(1, 49)
        Me.txtMsgLine2.Name = "txtMsgLine2"
        Me.txtMsgLine2.Size = New System.Drawing.Size(366, 23)
        Me.txtMsgLine2.TabIndex = 1
        Me.txtMsgLine2.Text = "999 of 9999"
        Me.txtMsgLine2.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtMsgLine1
        '
        Me.txtMsgLine1.BackColor = System.Drawing.Color.MidnightBlue
        Me.txtMsgLine1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtMsgLine1.Font = New System.Drawing.Font("Arial", 19.2!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMsgLine1.ForeColor = System.Drawing.Color.White
        Me.txtMsgLine1.Location = New System.Drawing.Point(3, 6)
        Me.txtMsgLine1.Name = "txtMsgLine1"
        Me.txtMsgLine1.Size = New System.Drawing.Size(366, 37)
        Me.txtMsgLine1.TabIndex = 0
        Me.txtMsgLine1.Text = "Loading..."
        Me.txtMsgLine1.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'pnlFiltering
        '
        Me.pnlFiltering.Controls.Add(Me.txtFreeFilter)
        Me.pnlFiltering.Controls.Add(Me.Panel3)
        Me.pnlFiltering.Controls.Add(Me.cboFilter)
        Me.pnlFiltering.Controls.Add(Me.Label9)
        Me.pnlFiltering.Location = New System.Drawing.Point(12, 88)
        Me.pnlFiltering.Name = "pnlFiltering"
        Me.pnlFiltering.Size = New System.Drawing.Size(381, 42)
        Me.pnlFiltering.TabIndex = 103
        Me.pnlFiltering.Visible = False
        '
        'txtFreeFilter
        '
        Me.txtFreeFilter.Font = New System.Drawing.Font("Arial", 11.0!)
        Me.txtFreeFilter.Location = New System.Drawing.Point(80, 9)
        Me.txtFreeFilter.Name = "txtFreeFilter"
        Me.txtFreeFilter.Size = New System.Drawing.Size(164, 29)
        Me.txtFreeFilter.TabIndex = 105
        '
        'Panel3
        '
        Me.Panel3.BackColor = System.Drawing.Color.DimGray
        Me.Panel3.Location = New System.Drawing.Point(12, 3)
        Me.Panel3.Margin = New System.Windows.Forms.Padding(2)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(357, 1)
        Me.Panel3.TabIndex = 104
        '
        'PBSImport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(120.0!, 120.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.Controls.Add(Me.pnlFiltering)
        Me.Controls.Add(Me.pnlFloatingMsg)
        Me.Controls.Add(Me.RichTextBox1)
        Me.Controls.Add(Me.picHelpLink)
        Me.Controls.Add(Me.pnlUpdate)
        Me.Controls.Add(Me.lnkExport)
        Me.Controls.Add(Me.pnlArea)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.dgData)
        Me.Controls.Add(Me.lnkLoadXLS)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.lblBusiness)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.lblFileName)
        Me.Controls.Add(Me.cboType)
        Me.Controls.Add(Me.lblDBLcn)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Name = "PBSImport"
        Me.Size = New System.Drawing.Size(1060, 595)
        Me.pnlUpdateBox.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.picCloseUpdate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlUpdate.ResumeLayout(False)
        Me.pnlUpdateOversizeWarn.ResumeLayout(False)
        Me.pnlUpdateOversizeWarn.PerformLayout()
        Me.pnlArea.ResumeLayout(False)
        Me.pnlArea.PerformLayout()
        CType(Me.dgData, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        CType(Me.picHelpLink, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlFloatingMsg.ResumeLayout(False)
        Me.pnlFloatingMsg.PerformLayout()
        Me.pnlFiltering.ResumeLayout(False)
        Me.pnlFiltering.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
