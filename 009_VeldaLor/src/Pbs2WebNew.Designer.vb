Partial Class Pbs2WebNew
    Inherits System.Windows.Forms.UserControl

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Pbs2WebNew))
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.pnlTransType = New System.Windows.Forms.Panel()
        Me.radOrder = New System.Windows.Forms.RadioButton()
        Me.radInvoice = New System.Windows.Forms.RadioButton()
        Me.pnlNetManDate = New System.Windows.Forms.Panel()
        Me.dteNetoMan = New System.Windows.Forms.DateTimePicker()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.pnlDates = New System.Windows.Forms.Panel()
        Me.datePeach = New System.Windows.Forms.DateTimePicker()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.dateTo = New System.Windows.Forms.DateTimePicker()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.dateFrom = New System.Windows.Forms.DateTimePicker()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.pnlOrdersAfter = New System.Windows.Forms.Panel()
        Me.dateOnlyAfter = New System.Windows.Forms.DateTimePicker()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.lblViewOrders = New System.Windows.Forms.LinkLabel()
        Me.btnStopProcess = New System.Windows.Forms.Button()
        Me.btnPrintOrders = New System.Windows.Forms.Button()
        Me.lblFileCount = New System.Windows.Forms.Label()
        Me.btnOpenOrders = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cboOrderDef = New System.Windows.Forms.ComboBox()
        Me.txtOrderStatus = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtOrderImportLocation = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.btnImportOrders = New System.Windows.Forms.Button()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.GroupBox6 = New System.Windows.Forms.GroupBox()
        Me.chkAccount = New System.Windows.Forms.CheckBox()
        Me.chkAlternates = New System.Windows.Forms.CheckBox()
        Me.txtBillTo = New System.Windows.Forms.TextBox()
        Me.chkBillTo = New System.Windows.Forms.CheckBox()
        Me.txtCustCode = New System.Windows.Forms.TextBox()
        Me.chkCustCode = New System.Windows.Forms.CheckBox()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.picCWait = New System.Windows.Forms.PictureBox()
        Me.picPWait = New System.Windows.Forms.PictureBox()
        Me.picCErr = New System.Windows.Forms.PictureBox()
        Me.picPErr = New System.Windows.Forms.PictureBox()
        Me.picCTick = New System.Windows.Forms.PictureBox()
        Me.picPTick = New System.Windows.Forms.PictureBox()
        Me.lblFTPStatus = New System.Windows.Forms.Label()
        Me.chkFTPCust = New System.Windows.Forms.CheckBox()
        Me.chkFTPProd = New System.Windows.Forms.CheckBox()
        Me.btnSend2FTP = New System.Windows.Forms.Button()
        Me.txtFTPAddress = New System.Windows.Forms.TextBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.txtFTPPwd = New System.Windows.Forms.TextBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.txtFTPUsername = New System.Windows.Forms.TextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.btnOpenCustomer = New System.Windows.Forms.Button()
        Me.lblCustStatus = New System.Windows.Forms.Label()
        Me.txtMktCode = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtCustExportLocation = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.btnExportCustomers = New System.Windows.Forms.Button()
        Me.chkExportCustHeaders = New System.Windows.Forms.CheckBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.btnOpenProduct = New System.Windows.Forms.Button()
        Me.lblProdStatus = New System.Windows.Forms.Label()
        Me.chkActiveOnly = New System.Windows.Forms.CheckBox()
        Me.chkNegStkAsZero = New System.Windows.Forms.CheckBox()
        Me.chkPriceList = New System.Windows.Forms.CheckBox()
        Me.txtQtyMask = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtPrefSupp = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtGrpCode = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtProdExportLocation = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnExportProducts = New System.Windows.Forms.Button()
        Me.chkExportProdHeaders = New System.Windows.Forms.CheckBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.pnlTransType.SuspendLayout()
        Me.pnlNetManDate.SuspendLayout()
        Me.pnlDates.SuspendLayout()
        Me.pnlOrdersAfter.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        CType(Me.picCWait, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picPWait, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picCErr, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picPErr, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picCTick, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picPTick, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TabControl1.Location = New System.Drawing.Point(3, 3)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(554, 587)
        Me.TabControl1.TabIndex = 26
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.Color.DarkGray
        Me.TabPage1.Controls.Add(Me.GroupBox4)
        Me.TabPage1.Location = New System.Drawing.Point(4, 29)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(546, 554)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "      Import Orders      "
        '
        'GroupBox4
        '
        Me.GroupBox4.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.GroupBox4.BackColor = System.Drawing.Color.DarkGray
        Me.GroupBox4.Controls.Add(Me.pnlTransType)
        Me.GroupBox4.Controls.Add(Me.pnlNetManDate)
        Me.GroupBox4.Controls.Add(Me.pnlDates)
        Me.GroupBox4.Controls.Add(Me.pnlOrdersAfter)
        Me.GroupBox4.Controls.Add(Me.lblViewOrders)
        Me.GroupBox4.Controls.Add(Me.btnStopProcess)
        Me.GroupBox4.Controls.Add(Me.btnPrintOrders)
        Me.GroupBox4.Controls.Add(Me.lblFileCount)
        Me.GroupBox4.Controls.Add(Me.btnOpenOrders)
        Me.GroupBox4.Controls.Add(Me.Label6)
        Me.GroupBox4.Controls.Add(Me.cboOrderDef)
        Me.GroupBox4.Controls.Add(Me.txtOrderStatus)
        Me.GroupBox4.Controls.Add(Me.Label8)
        Me.GroupBox4.Controls.Add(Me.txtOrderImportLocation)
        Me.GroupBox4.Controls.Add(Me.Label12)
        Me.GroupBox4.Controls.Add(Me.btnImportOrders)
        Me.GroupBox4.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.GroupBox4.Location = New System.Drawing.Point(-1, -9)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(551, 567)
        Me.GroupBox4.TabIndex = 8
        Me.GroupBox4.TabStop = False
        '
        'pnlTransType
        '
        Me.pnlTransType.Controls.Add(Me.radOrder)
        Me.pnlTransType.Controls.Add(Me.radInvoice)
        Me.pnlTransType.Location = New System.Drawing.Point(383, 73)
        Me.pnlTransType.Name = "pnlTransType"
        Me.pnlTransType.Size = New System.Drawing.Size(146, 49)
        Me.pnlTransType.TabIndex = 36
        Me.pnlTransType.Visible = False
        '
        'radOrder
        '
        Me.radOrder.AutoSize = True
        Me.radOrder.Location = New System.Drawing.Point(3, 3)
        Me.radOrder.Name = "radOrder"
        Me.radOrder.Size = New System.Drawing.Size(132, 23)
        Me.radOrder.TabIndex = 33
        Me.radOrder.Text = "Import as Order"
        Me.radOrder.UseVisualStyleBackColor = True
        '
        'radInvoice
        '
        Me.radInvoice.AutoSize = True
        Me.radInvoice.Checked = True
        Me.radInvoice.Location = New System.Drawing.Point(4, 25)
        Me.radInvoice.Name = "radInvoice"
        Me.radInvoice.Size = New System.Drawing.Size(141, 23)
        Me.radInvoice.TabIndex = 34
        Me.radInvoice.TabStop = True
        Me.radInvoice.Text = "Import as Invoice"
        Me.radInvoice.UseVisualStyleBackColor = True
        '
        'pnlNetManDate
        '
        Me.pnlNetManDate.Controls.Add(Me.dteNetoMan)
        Me.pnlNetManDate.Controls.Add(Me.Label19)
        Me.pnlNetManDate.Location = New System.Drawing.Point(21, 91)
        Me.pnlNetManDate.Name = "pnlNetManDate"
        Me.pnlNetManDate.Size = New System.Drawing.Size(252, 32)
        Me.pnlNetManDate.TabIndex = 42
        Me.pnlNetManDate.Visible = False
        '
        'dteNetoMan
        '
        Me.dteNetoMan.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dteNetoMan.Location = New System.Drawing.Point(93, 3)
        Me.dteNetoMan.Name = "dteNetoMan"
        Me.dteNetoMan.Size = New System.Drawing.Size(103, 27)
        Me.dteNetoMan.TabIndex = 21
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.Label19.Location = New System.Drawing.Point(3, 8)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(83, 19)
        Me.Label19.TabIndex = 20
        Me.Label19.Text = "Peach Date"
        '
        'pnlDates
        '
        Me.pnlDates.Controls.Add(Me.datePeach)
        Me.pnlDates.Controls.Add(Me.Label20)
        Me.pnlDates.Controls.Add(Me.dateTo)
        Me.pnlDates.Controls.Add(Me.Label18)
        Me.pnlDates.Controls.Add(Me.dateFrom)
        Me.pnlDates.Controls.Add(Me.Label14)
        Me.pnlDates.Location = New System.Drawing.Point(21, 91)
        Me.pnlDates.Name = "pnlDates"
        Me.pnlDates.Size = New System.Drawing.Size(360, 62)
        Me.pnlDates.TabIndex = 39
        Me.pnlDates.Visible = False
        '
        'datePeach
        '
        Me.datePeach.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.datePeach.Location = New System.Drawing.Point(93, 32)
        Me.datePeach.Name = "datePeach"
        Me.datePeach.Size = New System.Drawing.Size(103, 27)
        Me.datePeach.TabIndex = 42
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.Label20.Location = New System.Drawing.Point(4, 38)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(83, 19)
        Me.Label20.TabIndex = 41
        Me.Label20.Text = "Peach Date"
        '
        'dateTo
        '
        Me.dateTo.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dateTo.Location = New System.Drawing.Point(229, 4)
        Me.dateTo.Name = "dateTo"
        Me.dateTo.Size = New System.Drawing.Size(103, 27)
        Me.dateTo.TabIndex = 39
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.Label18.Location = New System.Drawing.Point(204, 8)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(24, 19)
        Me.Label18.TabIndex = 40
        Me.Label18.Text = "To"
        '
        'dateFrom
        '
        Me.dateFrom.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dateFrom.Location = New System.Drawing.Point(93, 4)
        Me.dateFrom.Name = "dateFrom"
        Me.dateFrom.Size = New System.Drawing.Size(103, 27)
        Me.dateFrom.TabIndex = 37
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.Label14.Location = New System.Drawing.Point(3, 8)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(76, 19)
        Me.Label14.TabIndex = 38
        Me.Label14.Text = "From Date"
        '
        'pnlOrdersAfter
        '
        Me.pnlOrdersAfter.Controls.Add(Me.dateOnlyAfter)
        Me.pnlOrdersAfter.Controls.Add(Me.Label7)
        Me.pnlOrdersAfter.Location = New System.Drawing.Point(21, 91)
        Me.pnlOrdersAfter.Name = "pnlOrdersAfter"
        Me.pnlOrdersAfter.Size = New System.Drawing.Size(252, 32)
        Me.pnlOrdersAfter.TabIndex = 41
        '
        'dateOnlyAfter
        '
        Me.dateOnlyAfter.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dateOnlyAfter.Location = New System.Drawing.Point(93, 3)
        Me.dateOnlyAfter.Name = "dateOnlyAfter"
        Me.dateOnlyAfter.Size = New System.Drawing.Size(103, 27)
        Me.dateOnlyAfter.TabIndex = 21
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.Label7.Location = New System.Drawing.Point(1, 8)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(88, 19)
        Me.Label7.TabIndex = 20
        Me.Label7.Text = "Orders after"
        '
        'lblViewOrders
        '
        Me.lblViewOrders.AutoSize = True
        Me.lblViewOrders.Location = New System.Drawing.Point(413, 43)
        Me.lblViewOrders.Name = "lblViewOrders"
        Me.lblViewOrders.Size = New System.Drawing.Size(104, 19)
        Me.lblViewOrders.TabIndex = 26
        Me.lblViewOrders.TabStop = True
        Me.lblViewOrders.Text = "View CSV Files"
        Me.lblViewOrders.Visible = False
        '
        'btnStopProcess
        '
        Me.btnStopProcess.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnStopProcess.Enabled = False
        Me.btnStopProcess.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.btnStopProcess.Image = CType(resources.GetObject("btnStopProcess.Image"), System.Drawing.Image)
        Me.btnStopProcess.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnStopProcess.Location = New System.Drawing.Point(277, 523)
        Me.btnStopProcess.Name = "btnStopProcess"
        Me.btnStopProcess.Size = New System.Drawing.Size(93, 32)
        Me.btnStopProcess.TabIndex = 22
        Me.btnStopProcess.Text = "Stop   "
        Me.btnStopProcess.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnStopProcess.UseVisualStyleBackColor = True
        '
        'btnPrintOrders
        '
        Me.btnPrintOrders.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnPrintOrders.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.btnPrintOrders.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnPrintOrders.Location = New System.Drawing.Point(486, 136)
        Me.btnPrintOrders.Name = "btnPrintOrders"
        Me.btnPrintOrders.Size = New System.Drawing.Size(39, 32)
        Me.btnPrintOrders.TabIndex = 19
        Me.btnPrintOrders.Text = "Print / View Orders"
        Me.btnPrintOrders.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnPrintOrders.UseVisualStyleBackColor = True
        Me.btnPrintOrders.Visible = False
        '
        'lblFileCount
        '
        Me.lblFileCount.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblFileCount.AutoSize = True
        Me.lblFileCount.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.lblFileCount.Location = New System.Drawing.Point(23, 502)
        Me.lblFileCount.Name = "lblFileCount"
        Me.lblFileCount.Size = New System.Drawing.Size(29, 19)
        Me.lblFileCount.TabIndex = 4
        Me.lblFileCount.Text = "....."
        '
        'btnOpenOrders
        '
        Me.btnOpenOrders.BackColor = System.Drawing.Color.Transparent
        Me.btnOpenOrders.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnOpenOrders.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.btnOpenOrders.Image = CType(resources.GetObject("btnOpenOrders.Image"), System.Drawing.Image)
        Me.btnOpenOrders.Location = New System.Drawing.Point(332, 36)
        Me.btnOpenOrders.Name = "btnOpenOrders"
        Me.btnOpenOrders.Size = New System.Drawing.Size(27, 25)
        Me.btnOpenOrders.TabIndex = 14
        Me.btnOpenOrders.UseVisualStyleBackColor = False
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.Label6.Location = New System.Drawing.Point(24, 67)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(54, 19)
        Me.Label6.TabIndex = 16
        Me.Label6.Text = "Format"
        '
        'cboOrderDef
        '
        Me.cboOrderDef.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboOrderDef.FormattingEnabled = True
        Me.cboOrderDef.Items.AddRange(New Object() {"", "eBay", "FoxWeb", "FSWeb", "OAPWeb", "4WDWeb", "Neto", "Magento", "NetoMan", "ChannelAdvisor", "TBWeb"})
        Me.cboOrderDef.Location = New System.Drawing.Point(114, 64)
        Me.cboOrderDef.Name = "cboOrderDef"
        Me.cboOrderDef.Size = New System.Drawing.Size(159, 27)
        Me.cboOrderDef.TabIndex = 15
        '
        'txtOrderStatus
        '
        Me.txtOrderStatus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtOrderStatus.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.txtOrderStatus.Location = New System.Drawing.Point(24, 181)
        Me.txtOrderStatus.Multiline = True
        Me.txtOrderStatus.Name = "txtOrderStatus"
        Me.txtOrderStatus.ReadOnly = True
        Me.txtOrderStatus.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtOrderStatus.Size = New System.Drawing.Size(509, 304)
        Me.txtOrderStatus.TabIndex = 14
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Calibri", 9.75!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label8.Location = New System.Drawing.Point(24, 156)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(55, 21)
        Me.Label8.TabIndex = 13
        Me.Label8.Text = "Status"
        '
        'txtOrderImportLocation
        '
        Me.txtOrderImportLocation.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.txtOrderImportLocation.Location = New System.Drawing.Point(114, 35)
        Me.txtOrderImportLocation.Name = "txtOrderImportLocation"
        Me.txtOrderImportLocation.Size = New System.Drawing.Size(212, 27)
        Me.txtOrderImportLocation.TabIndex = 3
        Me.txtOrderImportLocation.Text = "C:\WEBExport\Orders"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.Label12.Location = New System.Drawing.Point(24, 38)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(91, 19)
        Me.Label12.TabIndex = 2
        Me.Label12.Text = "File Location"
        '
        'btnImportOrders
        '
        Me.btnImportOrders.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnImportOrders.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.btnImportOrders.Image = CType(resources.GetObject("btnImportOrders.Image"), System.Drawing.Image)
        Me.btnImportOrders.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnImportOrders.Location = New System.Drawing.Point(384, 523)
        Me.btnImportOrders.Name = "btnImportOrders"
        Me.btnImportOrders.Size = New System.Drawing.Size(149, 32)
        Me.btnImportOrders.TabIndex = 0
        Me.btnImportOrders.Text = "Import Orders"
        Me.btnImportOrders.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnImportOrders.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.Color.DarkGray
        Me.TabPage2.Controls.Add(Me.GroupBox6)
        Me.TabPage2.Controls.Add(Me.GroupBox5)
        Me.TabPage2.Controls.Add(Me.GroupBox3)
        Me.TabPage2.Controls.Add(Me.GroupBox2)
        Me.TabPage2.Location = New System.Drawing.Point(4, 29)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(546, 554)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "      Export Data      "
        '
        'GroupBox6
        '
        Me.GroupBox6.BackColor = System.Drawing.Color.DarkGray
        Me.GroupBox6.Controls.Add(Me.chkAccount)
        Me.GroupBox6.Controls.Add(Me.chkAlternates)
        Me.GroupBox6.Controls.Add(Me.txtBillTo)
        Me.GroupBox6.Controls.Add(Me.chkBillTo)
        Me.GroupBox6.Controls.Add(Me.txtCustCode)
        Me.GroupBox6.Controls.Add(Me.chkCustCode)
        Me.GroupBox6.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.GroupBox6.Location = New System.Drawing.Point(6, 415)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(534, 119)
        Me.GroupBox6.TabIndex = 17
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "Import Options"
        '
        'chkAccount
        '
        Me.chkAccount.AutoSize = True
        Me.chkAccount.Location = New System.Drawing.Point(327, 57)
        Me.chkAccount.Name = "chkAccount"
        Me.chkAccount.Size = New System.Drawing.Size(160, 23)
        Me.chkAccount.TabIndex = 32
        Me.chkAccount.Text = "Invoices on Account"
        Me.chkAccount.UseVisualStyleBackColor = True
        '
        'chkAlternates
        '
        Me.chkAlternates.AutoSize = True
        Me.chkAlternates.Location = New System.Drawing.Point(327, 26)
        Me.chkAlternates.Name = "chkAlternates"
        Me.chkAlternates.Size = New System.Drawing.Size(194, 23)
        Me.chkAlternates.TabIndex = 30
        Me.chkAlternates.Text = "Check Product Alternates"
        Me.chkAlternates.UseVisualStyleBackColor = True
        '
        'txtBillTo
        '
        Me.txtBillTo.Enabled = False
        Me.txtBillTo.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.txtBillTo.Location = New System.Drawing.Point(212, 53)
        Me.txtBillTo.MaxLength = 10
        Me.txtBillTo.Name = "txtBillTo"
        Me.txtBillTo.Size = New System.Drawing.Size(103, 27)
        Me.txtBillTo.TabIndex = 28
        Me.txtBillTo.Text = "WEB99"
        Me.txtBillTo.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'chkBillTo
        '
        Me.chkBillTo.AutoSize = True
        Me.chkBillTo.Location = New System.Drawing.Point(17, 55)
        Me.chkBillTo.Name = "chkBillTo"
        Me.chkBillTo.Size = New System.Drawing.Size(167, 23)
        Me.chkBillTo.TabIndex = 29
        Me.chkBillTo.Text = "All Orders use Bill To"
        Me.chkBillTo.UseVisualStyleBackColor = True
        '
        'txtCustCode
        '
        Me.txtCustCode.Enabled = False
        Me.txtCustCode.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.txtCustCode.Location = New System.Drawing.Point(212, 22)
        Me.txtCustCode.MaxLength = 10
        Me.txtCustCode.Name = "txtCustCode"
        Me.txtCustCode.Size = New System.Drawing.Size(103, 27)
        Me.txtCustCode.TabIndex = 26
        Me.txtCustCode.Text = "WEB01"
        Me.txtCustCode.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'chkCustCode
        '
        Me.chkCustCode.AutoSize = True
        Me.chkCustCode.Location = New System.Drawing.Point(17, 24)
        Me.chkCustCode.Name = "chkCustCode"
        Me.chkCustCode.Size = New System.Drawing.Size(189, 23)
        Me.chkCustCode.TabIndex = 27
        Me.chkCustCode.Text = "All Orders use CustCode"
        Me.chkCustCode.UseVisualStyleBackColor = True
        '
        'GroupBox5
        '
        Me.GroupBox5.BackColor = System.Drawing.Color.DarkGray
        Me.GroupBox5.Controls.Add(Me.txtFTPAddress)
        Me.GroupBox5.Controls.Add(Me.txtFTPPwd)
        Me.GroupBox5.Controls.Add(Me.txtFTPUsername)
        Me.GroupBox5.Controls.Add(Me.picCWait)
        Me.GroupBox5.Controls.Add(Me.picPWait)
        Me.GroupBox5.Controls.Add(Me.picCErr)
        Me.GroupBox5.Controls.Add(Me.picPErr)
        Me.GroupBox5.Controls.Add(Me.picCTick)
        Me.GroupBox5.Controls.Add(Me.picPTick)
        Me.GroupBox5.Controls.Add(Me.lblFTPStatus)
        Me.GroupBox5.Controls.Add(Me.chkFTPCust)
        Me.GroupBox5.Controls.Add(Me.chkFTPProd)
        Me.GroupBox5.Controls.Add(Me.btnSend2FTP)
        Me.GroupBox5.Controls.Add(Me.Label16)
        Me.GroupBox5.Controls.Add(Me.Label17)
        Me.GroupBox5.Controls.Add(Me.Label15)
        Me.GroupBox5.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.GroupBox5.Location = New System.Drawing.Point(7, 267)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(533, 142)
        Me.GroupBox5.TabIndex = 7
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "FTP Connection"
        '
        'picCWait
        '
        Me.picCWait.Image = CType(resources.GetObject("picCWait.Image"), System.Drawing.Image)
        Me.picCWait.Location = New System.Drawing.Point(496, 49)
        Me.picCWait.Name = "picCWait"
        Me.picCWait.Size = New System.Drawing.Size(16, 16)
        Me.picCWait.TabIndex = 36
        Me.picCWait.TabStop = False
        Me.picCWait.Visible = False
        '
        'picPWait
        '
        Me.picPWait.Image = CType(resources.GetObject("picPWait.Image"), System.Drawing.Image)
        Me.picPWait.Location = New System.Drawing.Point(496, 24)
        Me.picPWait.Name = "picPWait"
        Me.picPWait.Size = New System.Drawing.Size(16, 16)
        Me.picPWait.TabIndex = 35
        Me.picPWait.TabStop = False
        Me.picPWait.Visible = False
        '
        'picCErr
        '
        Me.picCErr.Image = CType(resources.GetObject("picCErr.Image"), System.Drawing.Image)
        Me.picCErr.Location = New System.Drawing.Point(496, 49)
        Me.picCErr.Name = "picCErr"
        Me.picCErr.Size = New System.Drawing.Size(16, 16)
        Me.picCErr.TabIndex = 34
        Me.picCErr.TabStop = False
        Me.picCErr.Visible = False
        '
        'picPErr
        '
        Me.picPErr.Image = CType(resources.GetObject("picPErr.Image"), System.Drawing.Image)
        Me.picPErr.Location = New System.Drawing.Point(496, 24)
        Me.picPErr.Name = "picPErr"
        Me.picPErr.Size = New System.Drawing.Size(16, 16)
        Me.picPErr.TabIndex = 33
        Me.picPErr.TabStop = False
        Me.picPErr.Visible = False
        '
        'picCTick
        '
        Me.picCTick.Image = CType(resources.GetObject("picCTick.Image"), System.Drawing.Image)
        Me.picCTick.Location = New System.Drawing.Point(496, 49)
        Me.picCTick.Name = "picCTick"
        Me.picCTick.Size = New System.Drawing.Size(16, 16)
        Me.picCTick.TabIndex = 32
        Me.picCTick.TabStop = False
        Me.picCTick.Visible = False
        '
        'picPTick
        '
        Me.picPTick.Image = CType(resources.GetObject("picPTick.Image"), System.Drawing.Image)
        Me.picPTick.Location = New System.Drawing.Point(496, 24)
        Me.picPTick.Name = "picPTick"
        Me.picPTick.Size = New System.Drawing.Size(16, 16)
        Me.picPTick.TabIndex = 8
        Me.picPTick.TabStop = False
        Me.picPTick.Visible = False
        '
        'lblFTPStatus
        '
        Me.lblFTPStatus.AutoSize = True
        Me.lblFTPStatus.Font = New System.Drawing.Font("Calibri", 9.75!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFTPStatus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblFTPStatus.Location = New System.Drawing.Point(12, 112)
        Me.lblFTPStatus.Name = "lblFTPStatus"
        Me.lblFTPStatus.Size = New System.Drawing.Size(22, 21)
        Me.lblFTPStatus.TabIndex = 31
        Me.lblFTPStatus.Text = "..."
        '
        'chkFTPCust
        '
        Me.chkFTPCust.AutoSize = True
        Me.chkFTPCust.Checked = True
        Me.chkFTPCust.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkFTPCust.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.chkFTPCust.Location = New System.Drawing.Point(363, 48)
        Me.chkFTPCust.Name = "chkFTPCust"
        Me.chkFTPCust.Size = New System.Drawing.Size(135, 23)
        Me.chkFTPCust.TabIndex = 30
        Me.chkFTPCust.Text = "Send Customers"
        Me.chkFTPCust.UseVisualStyleBackColor = True
        '
        'chkFTPProd
        '
        Me.chkFTPProd.AutoSize = True
        Me.chkFTPProd.Checked = True
        Me.chkFTPProd.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkFTPProd.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.chkFTPProd.Location = New System.Drawing.Point(363, 23)
        Me.chkFTPProd.Name = "chkFTPProd"
        Me.chkFTPProd.Size = New System.Drawing.Size(122, 23)
        Me.chkFTPProd.TabIndex = 29
        Me.chkFTPProd.Text = "Send Products"
        Me.chkFTPProd.UseVisualStyleBackColor = True
        '
        'btnSend2FTP
        '
        Me.btnSend2FTP.Location = New System.Drawing.Point(417, 105)
        Me.btnSend2FTP.Name = "btnSend2FTP"
        Me.btnSend2FTP.Size = New System.Drawing.Size(101, 27)
        Me.btnSend2FTP.TabIndex = 28
        Me.btnSend2FTP.Text = "Upload to FTP"
        Me.btnSend2FTP.UseVisualStyleBackColor = True
        '
        'txtFTPAddress
        '
        Me.txtFTPAddress.Location = New System.Drawing.Point(104, 22)
        Me.txtFTPAddress.Name = "txtFTPAddress"
        Me.txtFTPAddress.Size = New System.Drawing.Size(242, 27)
        Me.txtFTPAddress.TabIndex = 22
        Me.txtFTPAddress.Text = "ftp://"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(11, 52)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(83, 19)
        Me.Label16.TabIndex = 23
        Me.Label16.Text = "Username: "
        '
        'txtFTPPwd
        '
        Me.txtFTPPwd.Location = New System.Drawing.Point(104, 74)
        Me.txtFTPPwd.Name = "txtFTPPwd"
        Me.txtFTPPwd.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtFTPPwd.Size = New System.Drawing.Size(182, 27)
        Me.txtFTPPwd.TabIndex = 26
        Me.txtFTPPwd.Text = "test"
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(11, 25)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(92, 19)
        Me.Label17.TabIndex = 21
        Me.Label17.Text = "FTP Address:"
        '
        'txtFTPUsername
        '
        Me.txtFTPUsername.Location = New System.Drawing.Point(104, 48)
        Me.txtFTPUsername.Name = "txtFTPUsername"
        Me.txtFTPUsername.Size = New System.Drawing.Size(182, 27)
        Me.txtFTPUsername.TabIndex = 24
        Me.txtFTPUsername.Text = "Test"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(11, 78)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(75, 19)
        Me.Label15.TabIndex = 25
        Me.Label15.Text = "Password:"
        '
        'GroupBox3
        '
        Me.GroupBox3.BackColor = System.Drawing.Color.DarkGray
        Me.GroupBox3.Controls.Add(Me.txtMktCode)
        Me.GroupBox3.Controls.Add(Me.txtCustExportLocation)
        Me.GroupBox3.Controls.Add(Me.btnOpenCustomer)
        Me.GroupBox3.Controls.Add(Me.lblCustStatus)
        Me.GroupBox3.Controls.Add(Me.Label10)
        Me.GroupBox3.Controls.Add(Me.Label11)
        Me.GroupBox3.Controls.Add(Me.btnExportCustomers)
        Me.GroupBox3.Controls.Add(Me.chkExportCustHeaders)
        Me.GroupBox3.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.GroupBox3.Location = New System.Drawing.Point(7, 139)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(533, 126)
        Me.GroupBox3.TabIndex = 6
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Customer Export"
        '
        'btnOpenCustomer
        '
        Me.btnOpenCustomer.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.btnOpenCustomer.Image = CType(resources.GetObject("btnOpenCustomer.Image"), System.Drawing.Image)
        Me.btnOpenCustomer.Location = New System.Drawing.Point(343, 26)
        Me.btnOpenCustomer.Name = "btnOpenCustomer"
        Me.btnOpenCustomer.Size = New System.Drawing.Size(24, 24)
        Me.btnOpenCustomer.TabIndex = 16
        Me.btnOpenCustomer.UseVisualStyleBackColor = True
        '
        'lblCustStatus
        '
        Me.lblCustStatus.AutoSize = True
        Me.lblCustStatus.Font = New System.Drawing.Font("Calibri", 9.75!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCustStatus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblCustStatus.Location = New System.Drawing.Point(11, 85)
        Me.lblCustStatus.Name = "lblCustStatus"
        Me.lblCustStatus.Size = New System.Drawing.Size(22, 21)
        Me.lblCustStatus.TabIndex = 13
        Me.lblCustStatus.Text = "..."
        '
        'txtMktCode
        '
        Me.txtMktCode.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.txtMktCode.Location = New System.Drawing.Point(107, 58)
        Me.txtMktCode.Name = "txtMktCode"
        Me.txtMktCode.Size = New System.Drawing.Size(107, 27)
        Me.txtMktCode.TabIndex = 5
        Me.txtMktCode.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.Label10.Location = New System.Drawing.Point(6, 61)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(67, 19)
        Me.Label10.TabIndex = 4
        Me.Label10.Text = "MktCode"
        '
        'txtCustExportLocation
        '
        Me.txtCustExportLocation.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.txtCustExportLocation.Location = New System.Drawing.Point(107, 26)
        Me.txtCustExportLocation.Name = "txtCustExportLocation"
        Me.txtCustExportLocation.Size = New System.Drawing.Size(230, 27)
        Me.txtCustExportLocation.TabIndex = 3
        Me.txtCustExportLocation.Text = "C:\WEBExport\Customer"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.Label11.Location = New System.Drawing.Point(6, 29)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(91, 19)
        Me.Label11.TabIndex = 2
        Me.Label11.Text = "File Location"
        '
        'btnExportCustomers
        '
        Me.btnExportCustomers.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.btnExportCustomers.Location = New System.Drawing.Point(420, 73)
        Me.btnExportCustomers.Name = "btnExportCustomers"
        Me.btnExportCustomers.Size = New System.Drawing.Size(101, 29)
        Me.btnExportCustomers.TabIndex = 0
        Me.btnExportCustomers.Text = "Export"
        Me.btnExportCustomers.UseVisualStyleBackColor = True
        '
        'chkExportCustHeaders
        '
        Me.chkExportCustHeaders.AutoSize = True
        Me.chkExportCustHeaders.Checked = True
        Me.chkExportCustHeaders.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkExportCustHeaders.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.chkExportCustHeaders.Location = New System.Drawing.Point(388, 28)
        Me.chkExportCustHeaders.Name = "chkExportCustHeaders"
        Me.chkExportCustHeaders.Size = New System.Drawing.Size(130, 23)
        Me.chkExportCustHeaders.TabIndex = 1
        Me.chkExportCustHeaders.Text = "Export Headers"
        Me.chkExportCustHeaders.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.BackColor = System.Drawing.Color.DarkGray
        Me.GroupBox2.Controls.Add(Me.btnOpenProduct)
        Me.GroupBox2.Controls.Add(Me.lblProdStatus)
        Me.GroupBox2.Controls.Add(Me.chkActiveOnly)
        Me.GroupBox2.Controls.Add(Me.chkNegStkAsZero)
        Me.GroupBox2.Controls.Add(Me.chkPriceList)
        Me.GroupBox2.Controls.Add(Me.txtQtyMask)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.txtPrefSupp)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.txtGrpCode)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.txtProdExportLocation)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.btnExportProducts)
        Me.GroupBox2.Controls.Add(Me.chkExportProdHeaders)
        Me.GroupBox2.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.GroupBox2.Location = New System.Drawing.Point(7, 7)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(533, 133)
        Me.GroupBox2.TabIndex = 5
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Product Export"
        '
        'btnOpenProduct
        '
        Me.btnOpenProduct.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.btnOpenProduct.Image = CType(resources.GetObject("btnOpenProduct.Image"), System.Drawing.Image)
        Me.btnOpenProduct.Location = New System.Drawing.Point(343, 22)
        Me.btnOpenProduct.Name = "btnOpenProduct"
        Me.btnOpenProduct.Size = New System.Drawing.Size(24, 24)
        Me.btnOpenProduct.TabIndex = 15
        Me.btnOpenProduct.UseVisualStyleBackColor = True
        '
        'lblProdStatus
        '
        Me.lblProdStatus.AutoSize = True
        Me.lblProdStatus.Font = New System.Drawing.Font("Calibri", 9.75!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProdStatus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblProdStatus.Location = New System.Drawing.Point(11, 108)
        Me.lblProdStatus.Name = "lblProdStatus"
        Me.lblProdStatus.Size = New System.Drawing.Size(22, 21)
        Me.lblProdStatus.TabIndex = 13
        Me.lblProdStatus.Text = "..."
        '
        'chkActiveOnly
        '
        Me.chkActiveOnly.AutoSize = True
        Me.chkActiveOnly.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.chkActiveOnly.Location = New System.Drawing.Point(197, 69)
        Me.chkActiveOnly.Name = "chkActiveOnly"
        Me.chkActiveOnly.Size = New System.Drawing.Size(105, 23)
        Me.chkActiveOnly.TabIndex = 12
        Me.chkActiveOnly.Text = "Active Only"
        Me.chkActiveOnly.UseVisualStyleBackColor = True
        '
        'chkNegStkAsZero
        '
        Me.chkNegStkAsZero.AutoSize = True
        Me.chkNegStkAsZero.Checked = True
        Me.chkNegStkAsZero.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkNegStkAsZero.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.chkNegStkAsZero.Location = New System.Drawing.Point(197, 87)
        Me.chkNegStkAsZero.Name = "chkNegStkAsZero"
        Me.chkNegStkAsZero.Size = New System.Drawing.Size(132, 23)
        Me.chkNegStkAsZero.TabIndex = 11
        Me.chkNegStkAsZero.Text = "Neg Stk as Zero"
        Me.chkNegStkAsZero.UseVisualStyleBackColor = True
        '
        'chkPriceList
        '
        Me.chkPriceList.AutoSize = True
        Me.chkPriceList.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.chkPriceList.Location = New System.Drawing.Point(197, 50)
        Me.chkPriceList.Name = "chkPriceList"
        Me.chkPriceList.Size = New System.Drawing.Size(124, 23)
        Me.chkPriceList.TabIndex = 10
        Me.chkPriceList.Text = "Price List Only"
        Me.chkPriceList.UseVisualStyleBackColor = True
        '
        'txtQtyMask
        '
        Me.txtQtyMask.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.txtQtyMask.Location = New System.Drawing.Point(490, 48)
        Me.txtQtyMask.Name = "txtQtyMask"
        Me.txtQtyMask.Size = New System.Drawing.Size(32, 27)
        Me.txtQtyMask.TabIndex = 9
        Me.txtQtyMask.Text = "100"
        Me.txtQtyMask.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.Label5.Location = New System.Drawing.Point(338, 52)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(155, 19)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "Mask Stk with ""+"" over"
        '
        'txtPrefSupp
        '
        Me.txtPrefSupp.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.txtPrefSupp.Location = New System.Drawing.Point(107, 80)
        Me.txtPrefSupp.Name = "txtPrefSupp"
        Me.txtPrefSupp.Size = New System.Drawing.Size(78, 27)
        Me.txtPrefSupp.TabIndex = 7
        Me.txtPrefSupp.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.Label4.Location = New System.Drawing.Point(6, 83)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(66, 19)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "PrefSupp"
        '
        'txtGrpCode
        '
        Me.txtGrpCode.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.txtGrpCode.Location = New System.Drawing.Point(107, 50)
        Me.txtGrpCode.Name = "txtGrpCode"
        Me.txtGrpCode.Size = New System.Drawing.Size(78, 27)
        Me.txtGrpCode.TabIndex = 5
        Me.txtGrpCode.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.Label3.Location = New System.Drawing.Point(6, 53)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(65, 19)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "GrpCode"
        '
        'txtProdExportLocation
        '
        Me.txtProdExportLocation.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.txtProdExportLocation.Location = New System.Drawing.Point(107, 22)
        Me.txtProdExportLocation.Name = "txtProdExportLocation"
        Me.txtProdExportLocation.Size = New System.Drawing.Size(230, 27)
        Me.txtProdExportLocation.TabIndex = 3
        Me.txtProdExportLocation.Text = "C:\WEBExport\Product"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.Label2.Location = New System.Drawing.Point(6, 25)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(91, 19)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "File Location"
        '
        'btnExportProducts
        '
        Me.btnExportProducts.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.btnExportProducts.Location = New System.Drawing.Point(421, 96)
        Me.btnExportProducts.Name = "btnExportProducts"
        Me.btnExportProducts.Size = New System.Drawing.Size(101, 29)
        Me.btnExportProducts.TabIndex = 0
        Me.btnExportProducts.Text = "Export"
        Me.btnExportProducts.UseVisualStyleBackColor = True
        '
        'chkExportProdHeaders
        '
        Me.chkExportProdHeaders.AutoSize = True
        Me.chkExportProdHeaders.Checked = True
        Me.chkExportProdHeaders.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkExportProdHeaders.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.chkExportProdHeaders.Location = New System.Drawing.Point(387, 24)
        Me.chkExportProdHeaders.Name = "chkExportProdHeaders"
        Me.chkExportProdHeaders.Size = New System.Drawing.Size(130, 23)
        Me.chkExportProdHeaders.TabIndex = 1
        Me.chkExportProdHeaders.Text = "Export Headers"
        Me.chkExportProdHeaders.UseVisualStyleBackColor = True
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 593)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(560, 25)
        Me.StatusStrip1.TabIndex = 27
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'lblStatus
        '
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(18, 20)
        Me.lblStatus.Text = "..."
        '
        'Pbs2WebNew
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(120.0!, 120.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.TabControl1)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.Name = "Pbs2WebNew"
        Me.Size = New System.Drawing.Size(560, 618)
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.pnlTransType.ResumeLayout(False)
        Me.pnlTransType.PerformLayout()
        Me.pnlNetManDate.ResumeLayout(False)
        Me.pnlNetManDate.PerformLayout()
        Me.pnlDates.ResumeLayout(False)
        Me.pnlDates.PerformLayout()
        Me.pnlOrdersAfter.ResumeLayout(False)
        Me.pnlOrdersAfter.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox6.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        CType(Me.picCWait, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picPWait, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picCErr, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picPErr, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picCTick, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picPTick, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
