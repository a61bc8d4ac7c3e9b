Partial Class GLXero
    Inherits System.Windows.Forms.UserControl

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GLXero))
        Dim DataGridViewCellStyle13 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle14 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle15 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle16 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle17 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle18 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle19 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle21 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle20 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle22 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle24 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle23 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle25 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.PictureBox7 = New System.Windows.Forms.PictureBox()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.lblNotExported = New System.Windows.Forms.LinkLabel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.dateTo = New System.Windows.Forms.DateTimePicker()
        Me.dateFrom = New System.Windows.Forms.DateTimePicker()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.txtBusinessName = New System.Windows.Forms.TextBox()
        Me.btnOpenFolder = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtExportFolder = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtPeachDB = New System.Windows.Forms.TextBox()
        Me.btnExportTrans = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.chkIncCOGS = New System.Windows.Forms.CheckBox()
        Me.chkExportGIServices = New System.Windows.Forms.CheckBox()
        Me.lblBypass = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.txtRounding = New System.Windows.Forms.TextBox()
        Me.PictureBox3 = New System.Windows.Forms.PictureBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtVariance = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtTotalDebit = New System.Windows.Forms.TextBox()
        Me.txtTotalCredit = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.grpLegend = New System.Windows.Forms.GroupBox()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.PictureBox6 = New System.Windows.Forms.PictureBox()
        Me.PictureBox5 = New System.Windows.Forms.PictureBox()
        Me.PictureBox4 = New System.Windows.Forms.PictureBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.btnDelLine = New System.Windows.Forms.Button()
        Me.btnAddLine = New System.Windows.Forms.Button()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.dgCrossOver = New System.Windows.Forms.DataGridView()
        Me.Lne = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.PeachGL = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.XEROGL = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnSaveGLCodes = New System.Windows.Forms.Button()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.chkAddGST = New System.Windows.Forms.CheckBox()
        Me.chkClearSuppBal = New System.Windows.Forms.CheckBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.lblSQL = New System.Windows.Forms.Label()
        Me.txtAdminPass = New System.Windows.Forms.TextBox()
        Me.chkNoFlag = New System.Windows.Forms.CheckBox()
        Me.chkIncludePurchJrnls = New System.Windows.Forms.CheckBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.txtFreightPurch = New System.Windows.Forms.TextBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.txtGSTPayable = New System.Windows.Forms.TextBox()
        Me.chkEnableDiv = New System.Windows.Forms.CheckBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.txtImpClearing = New System.Windows.Forms.TextBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.txtImportGI = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.txtGLRounding = New System.Windows.Forms.TextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.txtSOH = New System.Windows.Forms.TextBox()
        Me.txtCloseStk = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.radXeroSummary = New System.Windows.Forms.RadioButton()
        Me.radXeroStd = New System.Windows.Forms.RadioButton()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.pnlTrnGrid = New System.Windows.Forms.Panel()
        Me.btnTrnClose = New System.Windows.Forms.Button()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.dgGL = New System.Windows.Forms.DataGridView()
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgPbstrans = New System.Windows.Forms.DataGridView()
        Me.DueDate = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TrnCount = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        CType(Me.PictureBox7, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel4.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpLegend.SuspendLayout()
        CType(Me.PictureBox6, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox5, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage2.SuspendLayout()
        CType(Me.dgCrossOver, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage3.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.pnlTrnGrid.SuspendLayout()
        CType(Me.dgGL, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgPbstrans, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TabControl1.Location = New System.Drawing.Point(6, 6)
        Me.TabControl1.Margin = New System.Windows.Forms.Padding(4)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(676, 557)
        Me.TabControl1.TabIndex = 12
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage1.Controls.Add(Me.GroupBox1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 26)
        Me.TabPage1.Margin = New System.Windows.Forms.Padding(4)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(4)
        Me.TabPage1.Size = New System.Drawing.Size(668, 527)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "      Export Data      "
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.PictureBox7)
        Me.GroupBox1.Controls.Add(Me.Panel4)
        Me.GroupBox1.Controls.Add(Me.Button1)
        Me.GroupBox1.Controls.Add(Me.txtBusinessName)
        Me.GroupBox1.Controls.Add(Me.btnOpenFolder)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.txtExportFolder)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.txtPeachDB)
        Me.GroupBox1.Controls.Add(Me.btnExportTrans)
        Me.GroupBox1.Controls.Add(Me.Panel1)
        Me.GroupBox1.Controls.Add(Me.grpLegend)
        Me.GroupBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.GroupBox1.Location = New System.Drawing.Point(4, 4)
        Me.GroupBox1.Margin = New System.Windows.Forms.Padding(4)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Padding = New System.Windows.Forms.Padding(4)
        Me.GroupBox1.Size = New System.Drawing.Size(660, 519)
        Me.GroupBox1.TabIndex = 6
        Me.GroupBox1.TabStop = False
        '
        'PictureBox7
        '
        Me.PictureBox7.Image = CType(resources.GetObject("PictureBox7.Image"), System.Drawing.Image)
        Me.PictureBox7.Location = New System.Drawing.Point(12, 441)
        Me.PictureBox7.Margin = New System.Windows.Forms.Padding(4)
        Me.PictureBox7.Name = "PictureBox7"
        Me.PictureBox7.Size = New System.Drawing.Size(80, 74)
        Me.PictureBox7.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox7.TabIndex = 42
        Me.PictureBox7.TabStop = False
        '
        'Panel4
        '
        Me.Panel4.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Panel4.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel4.Controls.Add(Me.lblNotExported)
        Me.Panel4.Controls.Add(Me.Label1)
        Me.Panel4.Controls.Add(Me.dateTo)
        Me.Panel4.Controls.Add(Me.dateFrom)
        Me.Panel4.Controls.Add(Me.Label2)
        Me.Panel4.Location = New System.Drawing.Point(12, 96)
        Me.Panel4.Margin = New System.Windows.Forms.Padding(4)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(631, 91)
        Me.Panel4.TabIndex = 41
        '
        'lblNotExported
        '
        Me.lblNotExported.AutoSize = True
        Me.lblNotExported.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.lblNotExported.LinkColor = System.Drawing.Color.White
        Me.lblNotExported.Location = New System.Drawing.Point(391, 27)
        Me.lblNotExported.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblNotExported.Name = "lblNotExported"
        Me.lblNotExported.Size = New System.Drawing.Size(198, 40)
        Me.lblNotExported.TabIndex = 8
        Me.lblNotExported.TabStop = True
        Me.lblNotExported.Text = "Display summary of" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "transactions not exported"
        Me.lblNotExported.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.White
        Me.Label1.Location = New System.Drawing.Point(17, 15)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(79, 18)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "From Date"
        '
        'dateTo
        '
        Me.dateTo.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.dateTo.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dateTo.Location = New System.Drawing.Point(113, 49)
        Me.dateTo.Margin = New System.Windows.Forms.Padding(4)
        Me.dateTo.Name = "dateTo"
        Me.dateTo.Size = New System.Drawing.Size(117, 26)
        Me.dateTo.TabIndex = 6
        '
        'dateFrom
        '
        Me.dateFrom.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.dateFrom.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dateFrom.Location = New System.Drawing.Point(113, 11)
        Me.dateFrom.Margin = New System.Windows.Forms.Padding(4)
        Me.dateFrom.Name = "dateFrom"
        Me.dateFrom.Size = New System.Drawing.Size(117, 26)
        Me.dateFrom.TabIndex = 5
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.White
        Me.Label2.Location = New System.Drawing.Point(17, 50)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(61, 18)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "To Date"
        '
        'Button1
        '
        Me.Button1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button1.Image = CType(resources.GetObject("Button1.Image"), System.Drawing.Image)
        Me.Button1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Button1.Location = New System.Drawing.Point(377, 455)
        Me.Button1.Margin = New System.Windows.Forms.Padding(4)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(100, 46)
        Me.Button1.TabIndex = 39
        Me.Button1.Text = "Close "
        Me.Button1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Button1.UseVisualStyleBackColor = True
        '
        'txtBusinessName
        '
        Me.txtBusinessName.BackColor = System.Drawing.SystemColors.Control
        Me.txtBusinessName.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.txtBusinessName.Location = New System.Drawing.Point(232, 18)
        Me.txtBusinessName.Margin = New System.Windows.Forms.Padding(4)
        Me.txtBusinessName.Name = "txtBusinessName"
        Me.txtBusinessName.ReadOnly = True
        Me.txtBusinessName.Size = New System.Drawing.Size(389, 26)
        Me.txtBusinessName.TabIndex = 26
        Me.txtBusinessName.Text = "..."
        Me.txtBusinessName.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'btnOpenFolder
        '
        Me.btnOpenFolder.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOpenFolder.Image = CType(resources.GetObject("btnOpenFolder.Image"), System.Drawing.Image)
        Me.btnOpenFolder.Location = New System.Drawing.Point(399, 48)
        Me.btnOpenFolder.Margin = New System.Windows.Forms.Padding(4)
        Me.btnOpenFolder.Name = "btnOpenFolder"
        Me.btnOpenFolder.Size = New System.Drawing.Size(38, 38)
        Me.btnOpenFolder.TabIndex = 24
        Me.btnOpenFolder.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label4.Location = New System.Drawing.Point(8, 55)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(79, 18)
        Me.Label4.TabIndex = 10
        Me.Label4.Text = "Export Lcn"
        '
        'txtExportFolder
        '
        Me.txtExportFolder.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtExportFolder.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.txtExportFolder.Location = New System.Drawing.Point(104, 52)
        Me.txtExportFolder.Margin = New System.Windows.Forms.Padding(4)
        Me.txtExportFolder.Name = "txtExportFolder"
        Me.txtExportFolder.Size = New System.Drawing.Size(286, 26)
        Me.txtExportFolder.TabIndex = 9
        Me.txtExportFolder.Text = "C:\pbs2Xero"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label3.Location = New System.Drawing.Point(8, 22)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(71, 18)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "PeachDB"
        '
        'txtPeachDB
        '
        Me.txtPeachDB.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.txtPeachDB.Location = New System.Drawing.Point(104, 18)
        Me.txtPeachDB.Margin = New System.Windows.Forms.Padding(4)
        Me.txtPeachDB.Name = "txtPeachDB"
        Me.txtPeachDB.ReadOnly = True
        Me.txtPeachDB.Size = New System.Drawing.Size(119, 26)
        Me.txtPeachDB.TabIndex = 4
        Me.txtPeachDB.Text = "C:\Pbsvb"
        '
        'btnExportTrans
        '
        Me.btnExportTrans.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExportTrans.Image = CType(resources.GetObject("btnExportTrans.Image"), System.Drawing.Image)
        Me.btnExportTrans.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnExportTrans.Location = New System.Drawing.Point(487, 455)
        Me.btnExportTrans.Margin = New System.Windows.Forms.Padding(4)
        Me.btnExportTrans.Name = "btnExportTrans"
        Me.btnExportTrans.Size = New System.Drawing.Size(157, 46)
        Me.btnExportTrans.TabIndex = 0
        Me.btnExportTrans.Text = "    Export Data"
        Me.btnExportTrans.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.chkIncCOGS)
        Me.Panel1.Controls.Add(Me.chkExportGIServices)
        Me.Panel1.Controls.Add(Me.lblBypass)
        Me.Panel1.Controls.Add(Me.Label13)
        Me.Panel1.Controls.Add(Me.txtRounding)
        Me.Panel1.Controls.Add(Me.PictureBox3)
        Me.Panel1.Controls.Add(Me.PictureBox1)
        Me.Panel1.Controls.Add(Me.CheckBox1)
        Me.Panel1.Controls.Add(Me.Panel2)
        Me.Panel1.Controls.Add(Me.Label10)
        Me.Panel1.Controls.Add(Me.txtVariance)
        Me.Panel1.Controls.Add(Me.Label8)
        Me.Panel1.Controls.Add(Me.Label9)
        Me.Panel1.Controls.Add(Me.txtTotalDebit)
        Me.Panel1.Controls.Add(Me.txtTotalCredit)
        Me.Panel1.Controls.Add(Me.Label7)
        Me.Panel1.Location = New System.Drawing.Point(12, 206)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(4)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(631, 233)
        Me.Panel1.TabIndex = 18
        '
        'chkIncCOGS
        '
        Me.chkIncCOGS.AutoSize = True
        Me.chkIncCOGS.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkIncCOGS.Location = New System.Drawing.Point(23, 143)
        Me.chkIncCOGS.Margin = New System.Windows.Forms.Padding(4)
        Me.chkIncCOGS.Name = "chkIncCOGS"
        Me.chkIncCOGS.Size = New System.Drawing.Size(125, 22)
        Me.chkIncCOGS.TabIndex = 40
        Me.chkIncCOGS.Text = "Include COGS"
        Me.chkIncCOGS.UseVisualStyleBackColor = True
        Me.chkIncCOGS.Visible = False
        '
        'chkExportGIServices
        '
        Me.chkExportGIServices.AutoSize = True
        Me.chkExportGIServices.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkExportGIServices.Location = New System.Drawing.Point(23, 96)
        Me.chkExportGIServices.Margin = New System.Windows.Forms.Padding(4)
        Me.chkExportGIServices.Name = "chkExportGIServices"
        Me.chkExportGIServices.Size = New System.Drawing.Size(148, 22)
        Me.chkExportGIServices.TabIndex = 39
        Me.chkExportGIServices.Text = "Export Purchases"
        Me.chkExportGIServices.UseVisualStyleBackColor = True
        '
        'lblBypass
        '
        Me.lblBypass.AutoSize = True
        Me.lblBypass.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.lblBypass.ForeColor = System.Drawing.Color.Red
        Me.lblBypass.Location = New System.Drawing.Point(331, 182)
        Me.lblBypass.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblBypass.Name = "lblBypass"
        Me.lblBypass.Size = New System.Drawing.Size(232, 20)
        Me.lblBypass.TabIndex = 37
        Me.lblBypass.Text = "Bypass Exported Flag Ticked!"
        Me.lblBypass.Visible = False
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label13.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label13.Location = New System.Drawing.Point(337, 138)
        Me.Label13.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(71, 18)
        Me.Label13.TabIndex = 33
        Me.Label13.Text = "Rounding"
        '
        'txtRounding
        '
        Me.txtRounding.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.txtRounding.ForeColor = System.Drawing.Color.Red
        Me.txtRounding.Location = New System.Drawing.Point(419, 134)
        Me.txtRounding.Margin = New System.Windows.Forms.Padding(4)
        Me.txtRounding.Name = "txtRounding"
        Me.txtRounding.Size = New System.Drawing.Size(167, 26)
        Me.txtRounding.TabIndex = 32
        Me.txtRounding.Text = "0"
        Me.txtRounding.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'PictureBox3
        '
        Me.PictureBox3.Image = My.Resources.Resources.check3_24
        Me.PictureBox3.Location = New System.Drawing.Point(233, 97)
        Me.PictureBox3.Margin = New System.Windows.Forms.Padding(4)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Size = New System.Drawing.Size(24, 24)
        Me.PictureBox3.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox3.TabIndex = 29
        Me.PictureBox3.TabStop = False
        Me.PictureBox3.Visible = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.check3_24
        Me.PictureBox1.Location = New System.Drawing.Point(233, 31)
        Me.PictureBox1.Margin = New System.Windows.Forms.Padding(4)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(24, 24)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox1.TabIndex = 27
        Me.PictureBox1.TabStop = False
        Me.PictureBox1.Visible = False
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Checked = True
        Me.CheckBox1.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox1.Enabled = False
        Me.CheckBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CheckBox1.Location = New System.Drawing.Point(23, 27)
        Me.CheckBox1.Margin = New System.Windows.Forms.Padding(4)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(129, 22)
        Me.CheckBox1.TabIndex = 26
        Me.CheckBox1.Text = "Export GLJrnls"
        Me.CheckBox1.UseVisualStyleBackColor = True
        '
        'Panel2
        '
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel2.Location = New System.Drawing.Point(292, 15)
        Me.Panel2.Margin = New System.Windows.Forms.Padding(4)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(1, 201)
        Me.Panel2.TabIndex = 25
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label10.Location = New System.Drawing.Point(337, 106)
        Me.Label10.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(65, 18)
        Me.Label10.TabIndex = 19
        Me.Label10.Text = "Variance"
        '
        'txtVariance
        '
        Me.txtVariance.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.txtVariance.ForeColor = System.Drawing.Color.Red
        Me.txtVariance.Location = New System.Drawing.Point(419, 103)
        Me.txtVariance.Margin = New System.Windows.Forms.Padding(4)
        Me.txtVariance.Name = "txtVariance"
        Me.txtVariance.Size = New System.Drawing.Size(167, 26)
        Me.txtVariance.TabIndex = 18
        Me.txtVariance.Text = "0"
        Me.txtVariance.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label8.Location = New System.Drawing.Point(337, 46)
        Me.Label8.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(42, 18)
        Me.Label8.TabIndex = 16
        Me.Label8.Text = "Debit"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label9.Location = New System.Drawing.Point(337, 75)
        Me.Label9.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(47, 18)
        Me.Label9.TabIndex = 17
        Me.Label9.Text = "Credit"
        '
        'txtTotalDebit
        '
        Me.txtTotalDebit.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.txtTotalDebit.Location = New System.Drawing.Point(419, 43)
        Me.txtTotalDebit.Margin = New System.Windows.Forms.Padding(4)
        Me.txtTotalDebit.Name = "txtTotalDebit"
        Me.txtTotalDebit.ReadOnly = True
        Me.txtTotalDebit.Size = New System.Drawing.Size(167, 26)
        Me.txtTotalDebit.TabIndex = 13
        Me.txtTotalDebit.Text = "0"
        Me.txtTotalDebit.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtTotalCredit
        '
        Me.txtTotalCredit.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.txtTotalCredit.Location = New System.Drawing.Point(419, 73)
        Me.txtTotalCredit.Margin = New System.Windows.Forms.Padding(4)
        Me.txtTotalCredit.Name = "txtTotalCredit"
        Me.txtTotalCredit.ReadOnly = True
        Me.txtTotalCredit.Size = New System.Drawing.Size(167, 26)
        Me.txtTotalCredit.TabIndex = 14
        Me.txtTotalCredit.Text = "0"
        Me.txtTotalCredit.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label7.Location = New System.Drawing.Point(429, 15)
        Me.Label7.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(142, 18)
        Me.Label7.TabIndex = 15
        Me.Label7.Text = "Total Journals Value"
        '
        'grpLegend
        '
        Me.grpLegend.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.grpLegend.Controls.Add(Me.Label21)
        Me.grpLegend.Controls.Add(Me.Label20)
        Me.grpLegend.Controls.Add(Me.Label19)
        Me.grpLegend.Controls.Add(Me.PictureBox6)
        Me.grpLegend.Controls.Add(Me.PictureBox5)
        Me.grpLegend.Controls.Add(Me.PictureBox4)
        Me.grpLegend.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.grpLegend.Location = New System.Drawing.Point(315, 210)
        Me.grpLegend.Margin = New System.Windows.Forms.Padding(4)
        Me.grpLegend.Name = "grpLegend"
        Me.grpLegend.Padding = New System.Windows.Forms.Padding(4)
        Me.grpLegend.Size = New System.Drawing.Size(320, 202)
        Me.grpLegend.TabIndex = 40
        Me.grpLegend.TabStop = False
        Me.grpLegend.Text = "Legend"
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label21.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label21.Location = New System.Drawing.Point(109, 119)
        Me.Label21.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(107, 20)
        Me.Label21.TabIndex = 40
        Me.Label21.Text = "Export Failed"
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label20.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label20.Location = New System.Drawing.Point(109, 90)
        Me.Label20.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(143, 20)
        Me.Label20.TabIndex = 39
        Me.Label20.Text = "No Data to Export"
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label19.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label19.Location = New System.Drawing.Point(109, 60)
        Me.Label19.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(157, 20)
        Me.Label19.TabIndex = 38
        Me.Label19.Text = "Export Successfully"
        '
        'PictureBox6
        '
        Me.PictureBox6.Enabled = False
        Me.PictureBox6.Image = CType(resources.GetObject("PictureBox6.Image"), System.Drawing.Image)
        Me.PictureBox6.Location = New System.Drawing.Point(75, 90)
        Me.PictureBox6.Margin = New System.Windows.Forms.Padding(4)
        Me.PictureBox6.Name = "PictureBox6"
        Me.PictureBox6.Size = New System.Drawing.Size(21, 20)
        Me.PictureBox6.TabIndex = 30
        Me.PictureBox6.TabStop = False
        '
        'PictureBox5
        '
        Me.PictureBox5.Enabled = False
        Me.PictureBox5.Image = CType(resources.GetObject("PictureBox5.Image"), System.Drawing.Image)
        Me.PictureBox5.Location = New System.Drawing.Point(75, 119)
        Me.PictureBox5.Margin = New System.Windows.Forms.Padding(4)
        Me.PictureBox5.Name = "PictureBox5"
        Me.PictureBox5.Size = New System.Drawing.Size(21, 20)
        Me.PictureBox5.TabIndex = 29
        Me.PictureBox5.TabStop = False
        '
        'PictureBox4
        '
        Me.PictureBox4.Enabled = False
        Me.PictureBox4.Image = CType(resources.GetObject("PictureBox4.Image"), System.Drawing.Image)
        Me.PictureBox4.Location = New System.Drawing.Point(75, 60)
        Me.PictureBox4.Margin = New System.Windows.Forms.Padding(4)
        Me.PictureBox4.Name = "PictureBox4"
        Me.PictureBox4.Size = New System.Drawing.Size(21, 20)
        Me.PictureBox4.TabIndex = 28
        Me.PictureBox4.TabStop = False
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage2.Controls.Add(Me.btnDelLine)
        Me.TabPage2.Controls.Add(Me.btnAddLine)
        Me.TabPage2.Controls.Add(Me.Label11)
        Me.TabPage2.Controls.Add(Me.dgCrossOver)
        Me.TabPage2.Controls.Add(Me.btnSaveGLCodes)
        Me.TabPage2.Location = New System.Drawing.Point(4, 26)
        Me.TabPage2.Margin = New System.Windows.Forms.Padding(4)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(4)
        Me.TabPage2.Size = New System.Drawing.Size(668, 527)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "      Crossover Codes      "
        '
        'btnDelLine
        '
        Me.btnDelLine.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDelLine.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.btnDelLine.Image = CType(resources.GetObject("btnDelLine.Image"), System.Drawing.Image)
        Me.btnDelLine.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnDelLine.Location = New System.Drawing.Point(48, 460)
        Me.btnDelLine.Margin = New System.Windows.Forms.Padding(4)
        Me.btnDelLine.Name = "btnDelLine"
        Me.btnDelLine.Size = New System.Drawing.Size(137, 42)
        Me.btnDelLine.TabIndex = 198
        Me.btnDelLine.Text = "Delete Line"
        Me.btnDelLine.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnDelLine.UseVisualStyleBackColor = True
        '
        'btnAddLine
        '
        Me.btnAddLine.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAddLine.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.btnAddLine.Image = CType(resources.GetObject("btnAddLine.Image"), System.Drawing.Image)
        Me.btnAddLine.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnAddLine.Location = New System.Drawing.Point(216, 460)
        Me.btnAddLine.Margin = New System.Windows.Forms.Padding(4)
        Me.btnAddLine.Name = "btnAddLine"
        Me.btnAddLine.Size = New System.Drawing.Size(175, 42)
        Me.btnAddLine.TabIndex = 197
        Me.btnAddLine.Text = "Add New Entry  "
        Me.btnAddLine.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnAddLine.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label11.Location = New System.Drawing.Point(45, 14)
        Me.Label11.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(435, 54)
        Me.Label11.TabIndex = 9
        Me.Label11.Text = "Enter the Peach GLCode and the corresponding XERO GLCode;" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "During Export, the" &
    " Codes will be converted if found in this table." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "No entry needed for Codes t" &
    "hat are the same."
        '
        'dgCrossOver
        '
        Me.dgCrossOver.AllowUserToAddRows = False
        Me.dgCrossOver.AllowUserToDeleteRows = False
        Me.dgCrossOver.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgCrossOver.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgCrossOver.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgCrossOver.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Lne, Me.PeachGL, Me.XEROGL})
        Me.dgCrossOver.Location = New System.Drawing.Point(48, 78)
        Me.dgCrossOver.Margin = New System.Windows.Forms.Padding(4)
        Me.dgCrossOver.Name = "dgCrossOver"
        Me.dgCrossOver.Size = New System.Drawing.Size(583, 375)
        Me.dgCrossOver.TabIndex = 0
        '
        'Lne
        '
        DataGridViewCellStyle13.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Lne.DefaultCellStyle = DataGridViewCellStyle13
        Me.Lne.FillWeight = 43.40102!
        Me.Lne.HeaderText = "Lne"
        Me.Lne.Name = "Lne"
        Me.Lne.ReadOnly = True
        '
        'PeachGL
        '
        DataGridViewCellStyle14.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.PeachGL.DefaultCellStyle = DataGridViewCellStyle14
        Me.PeachGL.FillWeight = 120.7995!
        Me.PeachGL.HeaderText = "Peach GLCode"
        Me.PeachGL.Name = "PeachGL"
        '
        'XEROGL
        '
        DataGridViewCellStyle15.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.XEROGL.DefaultCellStyle = DataGridViewCellStyle15
        Me.XEROGL.FillWeight = 120.7995!
        Me.XEROGL.HeaderText = "Xero GLCode"
        Me.XEROGL.Name = "XEROGL"
        '
        'btnSaveGLCodes
        '
        Me.btnSaveGLCodes.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSaveGLCodes.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSaveGLCodes.Image = CType(resources.GetObject("btnSaveGLCodes.Image"), System.Drawing.Image)
        Me.btnSaveGLCodes.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveGLCodes.Location = New System.Drawing.Point(513, 460)
        Me.btnSaveGLCodes.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSaveGLCodes.Name = "btnSaveGLCodes"
        Me.btnSaveGLCodes.Size = New System.Drawing.Size(117, 42)
        Me.btnSaveGLCodes.TabIndex = 1
        Me.btnSaveGLCodes.Text = "     Save"
        Me.btnSaveGLCodes.UseVisualStyleBackColor = True
        '
        'TabPage3
        '
        Me.TabPage3.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage3.Controls.Add(Me.GroupBox5)
        Me.TabPage3.Controls.Add(Me.GroupBox4)
        Me.TabPage3.Controls.Add(Me.GroupBox3)
        Me.TabPage3.Controls.Add(Me.GroupBox2)
        Me.TabPage3.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.TabPage3.Location = New System.Drawing.Point(4, 26)
        Me.TabPage3.Margin = New System.Windows.Forms.Padding(4)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(4)
        Me.TabPage3.Size = New System.Drawing.Size(668, 527)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "      Options      "
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.chkAddGST)
        Me.GroupBox5.Controls.Add(Me.chkClearSuppBal)
        Me.GroupBox5.Controls.Add(Me.chkIncludePurchJrnls)
        Me.GroupBox5.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.GroupBox5.Location = New System.Drawing.Point(12, 165)
        Me.GroupBox5.Margin = New System.Windows.Forms.Padding(4)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Padding = New System.Windows.Forms.Padding(4)
        Me.GroupBox5.Size = New System.Drawing.Size(267, 160)
        Me.GroupBox5.TabIndex = 44
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Misc"
        '
        'chkAddGST
        '
        Me.chkAddGST.AutoSize = True
        Me.chkAddGST.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkAddGST.Location = New System.Drawing.Point(28, 84)
        Me.chkAddGST.Margin = New System.Windows.Forms.Padding(4)
        Me.chkAddGST.Name = "chkAddGST"
        Me.chkAddGST.Size = New System.Drawing.Size(144, 22)
        Me.chkAddGST.TabIndex = 45
        Me.chkAddGST.Text = "Add GST to Total"
        Me.chkAddGST.UseVisualStyleBackColor = True
        '
        'chkClearSuppBal
        '
        Me.chkClearSuppBal.AutoSize = True
        Me.chkClearSuppBal.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkClearSuppBal.Location = New System.Drawing.Point(28, 42)
        Me.chkClearSuppBal.Margin = New System.Windows.Forms.Padding(4)
        Me.chkClearSuppBal.Name = "chkClearSuppBal"
        Me.chkClearSuppBal.Size = New System.Drawing.Size(191, 22)
        Me.chkClearSuppBal.TabIndex = 44
        Me.chkClearSuppBal.Text = "Reset Supplier Balances"
        Me.chkClearSuppBal.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.lblSQL)
        Me.GroupBox4.Controls.Add(Me.txtAdminPass)
        Me.GroupBox4.Controls.Add(Me.chkNoFlag)
        Me.GroupBox4.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.GroupBox4.Location = New System.Drawing.Point(12, 368)
        Me.GroupBox4.Margin = New System.Windows.Forms.Padding(4)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Padding = New System.Windows.Forms.Padding(4)
        Me.GroupBox4.Size = New System.Drawing.Size(267, 122)
        Me.GroupBox4.TabIndex = 40
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Admin"
        '
        'lblSQL
        '
        Me.lblSQL.AutoSize = True
        Me.lblSQL.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSQL.ForeColor = System.Drawing.Color.Gray
        Me.lblSQL.Location = New System.Drawing.Point(133, 17)
        Me.lblSQL.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblSQL.Name = "lblSQL"
        Me.lblSQL.Size = New System.Drawing.Size(117, 36)
        Me.lblSQL.TabIndex = 44
        Me.lblSQL.Text = """sql"" get queries " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "as they export."
        Me.lblSQL.Visible = False
        '
        'txtAdminPass
        '
        Me.txtAdminPass.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.txtAdminPass.Location = New System.Drawing.Point(41, 25)
        Me.txtAdminPass.Margin = New System.Windows.Forms.Padding(4)
        Me.txtAdminPass.Name = "txtAdminPass"
        Me.txtAdminPass.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtAdminPass.Size = New System.Drawing.Size(83, 26)
        Me.txtAdminPass.TabIndex = 29
        Me.txtAdminPass.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'chkNoFlag
        '
        Me.chkNoFlag.AutoSize = True
        Me.chkNoFlag.Enabled = False
        Me.chkNoFlag.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkNoFlag.Location = New System.Drawing.Point(41, 58)
        Me.chkNoFlag.Margin = New System.Windows.Forms.Padding(4)
        Me.chkNoFlag.Name = "chkNoFlag"
        Me.chkNoFlag.Size = New System.Drawing.Size(158, 22)
        Me.chkNoFlag.TabIndex = 28
        Me.chkNoFlag.Text = "Bypass Export Flag"
        Me.chkNoFlag.UseVisualStyleBackColor = True
        '
        'chkIncludePurchJrnls
        '
        Me.chkIncludePurchJrnls.AutoSize = True
        Me.chkIncludePurchJrnls.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkIncludePurchJrnls.Location = New System.Drawing.Point(28, 124)
        Me.chkIncludePurchJrnls.Margin = New System.Windows.Forms.Padding(4)
        Me.chkIncludePurchJrnls.Name = "chkIncludePurchJrnls"
        Me.chkIncludePurchJrnls.Size = New System.Drawing.Size(183, 22)
        Me.chkIncludePurchJrnls.TabIndex = 30
        Me.chkIncludePurchJrnls.Text = "Include Purch Jrnls (CI)"
        Me.chkIncludePurchJrnls.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Label22)
        Me.GroupBox3.Controls.Add(Me.txtFreightPurch)
        Me.GroupBox3.Controls.Add(Me.Label16)
        Me.GroupBox3.Controls.Add(Me.txtGSTPayable)
        Me.GroupBox3.Controls.Add(Me.chkEnableDiv)
        Me.GroupBox3.Controls.Add(Me.Label18)
        Me.GroupBox3.Controls.Add(Me.txtImpClearing)
        Me.GroupBox3.Controls.Add(Me.Label17)
        Me.GroupBox3.Controls.Add(Me.txtImportGI)
        Me.GroupBox3.Controls.Add(Me.Label12)
        Me.GroupBox3.Controls.Add(Me.txtGLRounding)
        Me.GroupBox3.Controls.Add(Me.Label15)
        Me.GroupBox3.Controls.Add(Me.txtSOH)
        Me.GroupBox3.Controls.Add(Me.txtCloseStk)
        Me.GroupBox3.Controls.Add(Me.Label14)
        Me.GroupBox3.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.GroupBox3.Location = New System.Drawing.Point(288, 9)
        Me.GroupBox3.Margin = New System.Windows.Forms.Padding(4)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Padding = New System.Windows.Forms.Padding(4)
        Me.GroupBox3.Size = New System.Drawing.Size(368, 482)
        Me.GroupBox3.TabIndex = 39
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Peach GLCodes"
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label22.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Label22.Location = New System.Drawing.Point(59, 236)
        Me.Label22.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(128, 18)
        Me.Label22.TabIndex = 48
        Me.Label22.Text = "Freight Purchases"
        '
        'txtFreightPurch
        '
        Me.txtFreightPurch.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.txtFreightPurch.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.txtFreightPurch.Location = New System.Drawing.Point(240, 236)
        Me.txtFreightPurch.Margin = New System.Windows.Forms.Padding(4)
        Me.txtFreightPurch.Name = "txtFreightPurch"
        Me.txtFreightPurch.Size = New System.Drawing.Size(104, 26)
        Me.txtFreightPurch.TabIndex = 47
        Me.txtFreightPurch.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label16.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Label16.Location = New System.Drawing.Point(59, 203)
        Me.Label16.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(146, 18)
        Me.Label16.TabIndex = 46
        Me.Label16.Text = "GST Payable (Sales)"
        '
        'txtGSTPayable
        '
        Me.txtGSTPayable.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.txtGSTPayable.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.txtGSTPayable.Location = New System.Drawing.Point(240, 202)
        Me.txtGSTPayable.Margin = New System.Windows.Forms.Padding(4)
        Me.txtGSTPayable.Name = "txtGSTPayable"
        Me.txtGSTPayable.Size = New System.Drawing.Size(104, 26)
        Me.txtGSTPayable.TabIndex = 45
        Me.txtGSTPayable.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'chkEnableDiv
        '
        Me.chkEnableDiv.AutoSize = True
        Me.chkEnableDiv.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkEnableDiv.Location = New System.Drawing.Point(63, 324)
        Me.chkEnableDiv.Margin = New System.Windows.Forms.Padding(4)
        Me.chkEnableDiv.Name = "chkEnableDiv"
        Me.chkEnableDiv.Size = New System.Drawing.Size(155, 22)
        Me.chkEnableDiv.TabIndex = 44
        Me.chkEnableDiv.Text = "Enable GL Division"
        Me.chkEnableDiv.UseVisualStyleBackColor = True
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label18.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Label18.Location = New System.Drawing.Point(59, 170)
        Me.Label18.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(152, 18)
        Me.Label18.TabIndex = 42
        Me.Label18.Text = "Import Clearing Offset" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'txtImpClearing
        '
        Me.txtImpClearing.Enabled = False
        Me.txtImpClearing.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.txtImpClearing.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.txtImpClearing.Location = New System.Drawing.Point(240, 167)
        Me.txtImpClearing.Margin = New System.Windows.Forms.Padding(4)
        Me.txtImpClearing.Name = "txtImpClearing"
        Me.txtImpClearing.Size = New System.Drawing.Size(104, 26)
        Me.txtImpClearing.TabIndex = 41
        Me.txtImpClearing.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label17.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Label17.Location = New System.Drawing.Point(59, 137)
        Me.Label17.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(69, 18)
        Me.Label17.TabIndex = 39
        Me.Label17.Text = "Import GI"
        '
        'txtImportGI
        '
        Me.txtImportGI.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.txtImportGI.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.txtImportGI.Location = New System.Drawing.Point(240, 133)
        Me.txtImportGI.Margin = New System.Windows.Forms.Padding(4)
        Me.txtImportGI.Name = "txtImportGI"
        Me.txtImportGI.Size = New System.Drawing.Size(104, 26)
        Me.txtImportGI.TabIndex = 38
        Me.txtImportGI.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Label12.Location = New System.Drawing.Point(59, 37)
        Me.Label12.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(131, 18)
        Me.Label12.TabIndex = 33
        Me.Label12.Text = "Rounding GLCode"
        '
        'txtGLRounding
        '
        Me.txtGLRounding.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.txtGLRounding.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.txtGLRounding.Location = New System.Drawing.Point(240, 30)
        Me.txtGLRounding.Margin = New System.Windows.Forms.Padding(4)
        Me.txtGLRounding.Name = "txtGLRounding"
        Me.txtGLRounding.Size = New System.Drawing.Size(104, 26)
        Me.txtGLRounding.TabIndex = 32
        Me.txtGLRounding.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label15.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Label15.Location = New System.Drawing.Point(59, 103)
        Me.Label15.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(101, 18)
        Me.Label15.TabIndex = 37
        Me.Label15.Text = "Closing Stock"
        '
        'txtSOH
        '
        Me.txtSOH.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.txtSOH.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.txtSOH.Location = New System.Drawing.Point(240, 64)
        Me.txtSOH.Margin = New System.Windows.Forms.Padding(4)
        Me.txtSOH.Name = "txtSOH"
        Me.txtSOH.Size = New System.Drawing.Size(104, 26)
        Me.txtSOH.TabIndex = 34
        Me.txtSOH.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtCloseStk
        '
        Me.txtCloseStk.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.txtCloseStk.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.txtCloseStk.Location = New System.Drawing.Point(240, 98)
        Me.txtCloseStk.Margin = New System.Windows.Forms.Padding(4)
        Me.txtCloseStk.Name = "txtCloseStk"
        Me.txtCloseStk.Size = New System.Drawing.Size(104, 26)
        Me.txtCloseStk.TabIndex = 36
        Me.txtCloseStk.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label14.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Label14.Location = New System.Drawing.Point(59, 70)
        Me.Label14.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(107, 18)
        Me.Label14.TabIndex = 35
        Me.Label14.Text = "Stock on Hand"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.radXeroSummary)
        Me.GroupBox2.Controls.Add(Me.radXeroStd)
        Me.GroupBox2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.GroupBox2.Location = New System.Drawing.Point(12, 9)
        Me.GroupBox2.Margin = New System.Windows.Forms.Padding(4)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Padding = New System.Windows.Forms.Padding(4)
        Me.GroupBox2.Size = New System.Drawing.Size(267, 149)
        Me.GroupBox2.TabIndex = 38
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Version"
        '
        'radXeroSummary
        '
        Me.radXeroSummary.AutoSize = True
        Me.radXeroSummary.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.radXeroSummary.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.radXeroSummary.Location = New System.Drawing.Point(44, 70)
        Me.radXeroSummary.Margin = New System.Windows.Forms.Padding(4)
        Me.radXeroSummary.Name = "radXeroSummary"
        Me.radXeroSummary.Size = New System.Drawing.Size(127, 21)
        Me.radXeroSummary.TabIndex = 1
        Me.radXeroSummary.Text = "Xero Summary"
        Me.radXeroSummary.UseVisualStyleBackColor = True
        '
        'radXeroStd
        '
        Me.radXeroStd.AutoSize = True
        Me.radXeroStd.Checked = True
        Me.radXeroStd.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.radXeroStd.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.radXeroStd.Location = New System.Drawing.Point(44, 33)
        Me.radXeroStd.Margin = New System.Windows.Forms.Padding(4)
        Me.radXeroStd.Name = "radXeroStd"
        Me.radXeroStd.Size = New System.Drawing.Size(122, 21)
        Me.radXeroStd.TabIndex = 0
        Me.radXeroStd.TabStop = True
        Me.radXeroStd.Text = "Xero Standard"
        Me.radXeroStd.UseVisualStyleBackColor = True
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 564)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(684, 25)
        Me.StatusStrip1.SizingGrip = False
        Me.StatusStrip1.TabIndex = 13
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'lblStatus
        '
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(18, 20)
        Me.lblStatus.Text = "..."
        '
        'pnlTrnGrid
        '
        Me.pnlTrnGrid.Controls.Add(Me.btnTrnClose)
        Me.pnlTrnGrid.Controls.Add(Me.Label5)
        Me.pnlTrnGrid.Controls.Add(Me.Label6)
        Me.pnlTrnGrid.Controls.Add(Me.dgGL)
        Me.pnlTrnGrid.Controls.Add(Me.dgPbstrans)
        Me.pnlTrnGrid.Location = New System.Drawing.Point(0, 0)
        Me.pnlTrnGrid.Name = "pnlTrnGrid"
        Me.pnlTrnGrid.Size = New System.Drawing.Size(10, 563)
        Me.pnlTrnGrid.TabIndex = 43
        Me.pnlTrnGrid.Visible = False
        '
        'btnTrnClose
        '
        Me.btnTrnClose.Image = My.Resources.Resources.close_blue_20
        Me.btnTrnClose.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnTrnClose.Location = New System.Drawing.Point(580, 19)
        Me.btnTrnClose.Name = "btnTrnClose"
        Me.btnTrnClose.Size = New System.Drawing.Size(78, 23)
        Me.btnTrnClose.TabIndex = 16
        Me.btnTrnClose.Text = "Close"
        Me.btnTrnClose.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnTrnClose.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Label5.Location = New System.Drawing.Point(351, 51)
        Me.Label5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(147, 25)
        Me.Label5.TabIndex = 14
        Me.Label5.Text = "General Ledger"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Label6.Location = New System.Drawing.Point(22, 51)
        Me.Label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(150, 25)
        Me.Label6.TabIndex = 13
        Me.Label6.Text = "Trading System"
        '
        'dgGL
        '
        Me.dgGL.AllowUserToAddRows = False
        Me.dgGL.AllowUserToDeleteRows = False
        Me.dgGL.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        DataGridViewCellStyle16.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle16.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle16.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.25!)
        DataGridViewCellStyle16.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle16.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle16.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle16.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgGL.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle16
        Me.dgGL.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgGL.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn1, Me.DataGridViewTextBoxColumn2})
        DataGridViewCellStyle17.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle17.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle17.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle17.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle17.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle17.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle17.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgGL.DefaultCellStyle = DataGridViewCellStyle17
        Me.dgGL.Location = New System.Drawing.Point(347, 86)
        Me.dgGL.Margin = New System.Windows.Forms.Padding(4)
        Me.dgGL.Name = "dgGL"
        Me.dgGL.ReadOnly = True
        Me.dgGL.RowHeadersWidth = 20
        DataGridViewCellStyle18.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dgGL.RowsDefaultCellStyle = DataGridViewCellStyle18
        Me.dgGL.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgGL.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgGL.Size = New System.Drawing.Size(311, 450)
        Me.dgGL.TabIndex = 12
        '
        'DataGridViewTextBoxColumn1
        '
        DataGridViewCellStyle19.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle19.Format = "dd/MM/yyyy"
        Me.DataGridViewTextBoxColumn1.DefaultCellStyle = DataGridViewCellStyle19
        Me.DataGridViewTextBoxColumn1.HeaderText = "DueDate"
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.ReadOnly = True
        '
        'DataGridViewTextBoxColumn2
        '
        DataGridViewCellStyle21.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.DataGridViewTextBoxColumn2.DefaultCellStyle = DataGridViewCellStyle21
        Me.DataGridViewTextBoxColumn2.HeaderText = "No of Trans"
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.ReadOnly = True
        '
        'dgPbstrans
        '
        Me.dgPbstrans.AllowUserToAddRows = False
        Me.dgPbstrans.AllowUserToDeleteRows = False
        Me.dgPbstrans.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        DataGridViewCellStyle20.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle20.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle20.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.25!)
        DataGridViewCellStyle20.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle20.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle20.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle20.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgPbstrans.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle20
        Me.dgPbstrans.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgPbstrans.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DueDate, Me.TrnCount})
        DataGridViewCellStyle22.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle22.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle22.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle22.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle22.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle22.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle22.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgPbstrans.DefaultCellStyle = DataGridViewCellStyle22
        Me.dgPbstrans.Location = New System.Drawing.Point(16, 86)
        Me.dgPbstrans.Margin = New System.Windows.Forms.Padding(4)
        Me.dgPbstrans.Name = "dgPbstrans"
        Me.dgPbstrans.ReadOnly = True
        Me.dgPbstrans.RowHeadersWidth = 20
        DataGridViewCellStyle24.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dgPbstrans.RowsDefaultCellStyle = DataGridViewCellStyle24
        Me.dgPbstrans.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgPbstrans.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgPbstrans.Size = New System.Drawing.Size(308, 450)
        Me.dgPbstrans.TabIndex = 11
        '
        'DueDate
        '
        DataGridViewCellStyle23.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle23.Format = "dd/MM/yyyy"
        DataGridViewCellStyle23.NullValue = Nothing
        Me.DueDate.DefaultCellStyle = DataGridViewCellStyle23
        Me.DueDate.HeaderText = "DueDate"
        Me.DueDate.Name = "DueDate"
        Me.DueDate.ReadOnly = True
        '
        'TrnCount
        '
        DataGridViewCellStyle25.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.TrnCount.DefaultCellStyle = DataGridViewCellStyle25
        Me.TrnCount.HeaderText = "No of Trans"
        Me.TrnCount.Name = "TrnCount"
        Me.TrnCount.ReadOnly = True
        '
        'GLXero
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(120.0!, 120.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.Controls.Add(Me.pnlTrnGrid)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.TabControl1)
        Me.Name = "GLXero"
        Me.Size = New System.Drawing.Size(684, 589)
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.PictureBox7, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel4.ResumeLayout(False)
        Me.Panel4.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpLegend.ResumeLayout(False)
        Me.grpLegend.PerformLayout()
        CType(Me.PictureBox6, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox5, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        CType(Me.dgCrossOver, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage3.ResumeLayout(False)
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.pnlTrnGrid.ResumeLayout(False)
        Me.pnlTrnGrid.PerformLayout()
        CType(Me.dgGL, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgPbstrans, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
