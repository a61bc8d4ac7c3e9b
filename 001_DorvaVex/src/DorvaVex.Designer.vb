Partial Class DorvaVex
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DorvaVex))
        Me.Label7 = New System.Windows.Forms.Label()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.pnlTerms = New System.Windows.Forms.Panel()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.chkTerms = New System.Windows.Forms.CheckBox()
        Me.btnTermsCancel = New System.Windows.Forms.Button()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.btnTermsUpdate = New System.Windows.Forms.Button()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.LinkLabel3 = New System.Windows.Forms.LinkLabel()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.prgStatus = New System.Windows.Forms.ToolStripProgressBar()
        Me.lblAltIP = New System.Windows.Forms.ToolStripLabel()
        Me.fraOptions = New System.Windows.Forms.Panel()
        Me.chkOptimise = New System.Windows.Forms.CheckBox()
        Me.chkInitialiseSKU = New System.Windows.Forms.CheckBox()
        Me.chkChangePart = New System.Windows.Forms.CheckBox()
        Me.lblUsePackSize = New System.Windows.Forms.Label()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.LinkLabel2 = New System.Windows.Forms.LinkLabel()
        Me.chkPrefSuppALL = New System.Windows.Forms.CheckBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.chkDTSSupp = New System.Windows.Forms.CheckBox()
        Me.chkORDSupp = New System.Windows.Forms.CheckBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.txtPrefSupp = New System.Windows.Forms.TextBox()
        Me.chkUsePackSize = New System.Windows.Forms.CheckBox()
        Me.chkUpdateSKU = New System.Windows.Forms.CheckBox()
        Me.chkCoreLines = New System.Windows.Forms.CheckBox()
        Me.txtSuppName = New System.Windows.Forms.TextBox()
        Me.txtCompanyName = New System.Windows.Forms.TextBox()
        Me.chkCurrCost = New System.Windows.Forms.CheckBox()
        Me.chkDescr = New System.Windows.Forms.CheckBox()
        Me.chkPriceF = New System.Windows.Forms.CheckBox()
        Me.btnAssignPriceF = New System.Windows.Forms.Button()
        Me.chkUpdateRefFile = New System.Windows.Forms.CheckBox()
        Me.chkUpdateAltF7 = New System.Windows.Forms.CheckBox()
        Me.chkBrand = New System.Windows.Forms.CheckBox()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.picFenroRex = New System.Windows.Forms.PictureBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.chkCoreGroups = New System.Windows.Forms.CheckBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.txtBarCodeNoMatch = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtBarcodeMatch = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtLastUpd = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtCurrentProcess = New System.Windows.Forms.TextBox()
        Me.txtPartsScanned = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtStartTime = New System.Windows.Forms.TextBox()
        Me.txtFinishTime = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.radFullSync = New System.Windows.Forms.RadioButton()
        Me.radQuickSync = New System.Windows.Forms.RadioButton()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.chkRetailCalc = New System.Windows.Forms.CheckBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.btnSendSales = New System.Windows.Forms.Button()
        Me.chkSaveDX = New System.Windows.Forms.CheckBox()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.txtStatus = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.lblCsgn = New System.Windows.Forms.Label()
        Me.cboCsgnArea = New System.Windows.Forms.ComboBox()
        Me.radFromLastBatch = New System.Windows.Forms.RadioButton()
        Me.radReportPeriod = New System.Windows.Forms.RadioButton()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.pckToDate = New System.Windows.Forms.DateTimePicker()
        Me.pckFromDate = New System.Windows.Forms.DateTimePicker()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.btnCatOrdForm = New System.Windows.Forms.Button()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.dteToCleanse = New System.Windows.Forms.DateTimePicker()
        Me.optCleanse = New System.Windows.Forms.RadioButton()
        Me.optSlowMoving = New System.Windows.Forms.RadioButton()
        Me.dtSuperseded = New System.Windows.Forms.DateTimePicker()
        Me.optNLA = New System.Windows.Forms.RadioButton()
        Me.chkNotInStock = New System.Windows.Forms.CheckBox()
        Me.chkInStock = New System.Windows.Forms.CheckBox()
        Me.radSuperSession = New System.Windows.Forms.RadioButton()
        Me.radCorePartDiff = New System.Windows.Forms.RadioButton()
        Me.radPrimaryPartDiff = New System.Windows.Forms.RadioButton()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.radCorePartMatch = New System.Windows.Forms.RadioButton()
        Me.optCoreAddRem = New System.Windows.Forms.RadioButton()
        Me.chkABCoreOnly = New System.Windows.Forms.CheckBox()
        Me.optCoreLines = New System.Windows.Forms.RadioButton()
        Me.chkStocked = New System.Windows.Forms.CheckBox()
        Me.txtReportStatus = New System.Windows.Forms.TextBox()
        Me.btnReport = New System.Windows.Forms.Button()
        Me.optPrice = New System.Windows.Forms.RadioButton()
        Me.optCost = New System.Windows.Forms.RadioButton()
        Me.optPrefSupp = New System.Windows.Forms.RadioButton()
        Me.optMissing = New System.Windows.Forms.RadioButton()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.ReportViewer1 = New Microsoft.Reporting.WinForms.ReportViewer()
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.toolProgress = New System.Windows.Forms.ToolStripProgressBar()
        Me.toolStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.txtPwd = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.grpAdvance = New System.Windows.Forms.GroupBox()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.RadioButton4 = New System.Windows.Forms.RadioButton()
        Me.btnImportSuppliers = New System.Windows.Forms.Button()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.chkMatrix = New System.Windows.Forms.CheckBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.radSubgroupOnly = New System.Windows.Forms.RadioButton()
        Me.radGrpAndSubgroup = New System.Windows.Forms.RadioButton()
        Me.btnImportGroups = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.pnlTerms.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.fraOptions.SuspendLayout()
        Me.Panel5.SuspendLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picFenroRex, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.TabPage4.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.grpAdvance.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.Panel3.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.BackColor = System.Drawing.Color.Navy
        Me.Label7.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.Color.White
        Me.Label7.Location = New System.Drawing.Point(6, 3)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(706, 32)
        Me.Label7.TabIndex = 163
        Me.Label7.Text = "                             FenroRex Sync Store                         "
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage4)
        Me.TabControl1.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TabControl1.Location = New System.Drawing.Point(4, 40)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(630, 627)
        Me.TabControl1.TabIndex = 167
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage1.Controls.Add(Me.pnlTerms)
        Me.TabPage1.Controls.Add(Me.LinkLabel3)
        Me.TabPage1.Controls.Add(Me.ToolStrip1)
        Me.TabPage1.Controls.Add(Me.fraOptions)
        Me.TabPage1.Controls.Add(Me.btnCancel)
        Me.TabPage1.Controls.Add(Me.btnUpdate)
        Me.TabPage1.Controls.Add(Me.GroupBox2)
        Me.TabPage1.Controls.Add(Me.radFullSync)
        Me.TabPage1.Controls.Add(Me.radQuickSync)
        Me.TabPage1.Location = New System.Drawing.Point(4, 27)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(622, 596)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "     Sync Products     "
        '
        'pnlTerms
        '
        Me.pnlTerms.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlTerms.Controls.Add(Me.Label26)
        Me.pnlTerms.Controls.Add(Me.chkTerms)
        Me.pnlTerms.Controls.Add(Me.btnTermsCancel)
        Me.pnlTerms.Controls.Add(Me.Label25)
        Me.pnlTerms.Controls.Add(Me.btnTermsUpdate)
        Me.pnlTerms.Controls.Add(Me.Label24)
        Me.pnlTerms.Controls.Add(Me.Label23)
        Me.pnlTerms.Controls.Add(Me.Label22)
        Me.pnlTerms.Controls.Add(Me.Label21)
        Me.pnlTerms.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.pnlTerms.Location = New System.Drawing.Point(2, 241)
        Me.pnlTerms.Name = "pnlTerms"
        Me.pnlTerms.Size = New System.Drawing.Size(10, 366)
        Me.pnlTerms.TabIndex = 184
        Me.pnlTerms.Visible = False
        '
        'Label26
        '
        Me.Label26.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label26.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Label26.Location = New System.Drawing.Point(136, 276)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(317, 28)
        Me.Label26.TabIndex = 215
        Me.Label26.Text = "Backup Zenith before starting Sync"
        '
        'chkTerms
        '
        Me.chkTerms.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkTerms.AutoSize = True
        Me.chkTerms.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkTerms.ForeColor = System.Drawing.Color.Blue
        Me.chkTerms.Location = New System.Drawing.Point(18, 321)
        Me.chkTerms.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.chkTerms.Name = "chkTerms"
        Me.chkTerms.Size = New System.Drawing.Size(344, 22)
        Me.chkTerms.TabIndex = 214
        Me.chkTerms.Text = "I have read and agree, please Sync my system"
        Me.chkTerms.UseVisualStyleBackColor = True
        '
        'btnTermsCancel
        '
        Me.btnTermsCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnTermsCancel.Image = CType(resources.GetObject("btnTermsCancel.Image"), System.Drawing.Image)
        Me.btnTermsCancel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnTermsCancel.Location = New System.Drawing.Point(-208, 314)
        Me.btnTermsCancel.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.btnTermsCancel.Name = "btnTermsCancel"
        Me.btnTermsCancel.Size = New System.Drawing.Size(85, 40)
        Me.btnTermsCancel.TabIndex = 213
        Me.btnTermsCancel.Text = "Cancel"
        Me.btnTermsCancel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnTermsCancel.UseVisualStyleBackColor = True
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Location = New System.Drawing.Point(15, 224)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(513, 40)
        Me.Label25.TabIndex = 210
        Me.Label25.Text = "4. If a Core Line is affected by point 1 above, it will be added again with the " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "correct details."
        '
        'btnTermsUpdate
        '
        Me.btnTermsUpdate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnTermsUpdate.Enabled = False
        Me.btnTermsUpdate.Image = CType(resources.GetObject("btnTermsUpdate.Image"), System.Drawing.Image)
        Me.btnTermsUpdate.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnTermsUpdate.Location = New System.Drawing.Point(-111, 312)
        Me.btnTermsUpdate.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.btnTermsUpdate.Name = "btnTermsUpdate"
        Me.btnTermsUpdate.Size = New System.Drawing.Size(114, 40)
        Me.btnTermsUpdate.TabIndex = 212
        Me.btnTermsUpdate.Text = "Start Sync "
        Me.btnTermsUpdate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnTermsUpdate.UseVisualStyleBackColor = True
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(15, 178)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(571, 40)
        Me.Label24.TabIndex = 209
        Me.Label24.Text = "3. Once a SKU is attached via the Sync, if NP change a Part or Barcode (Supersess" & _
    "ion) " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "they will be changed in Zenith automatically." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(16, 129)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(563, 40)
        Me.Label23.TabIndex = 208
        Me.Label23.Text = "2. Any SKU’s on the Unrecognised Parts will be removed and your NP Supplier Code " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "will be prefixed with * so it will not reorder." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(15, 52)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(579, 80)
        Me.Label22.TabIndex = 207
        Me.Label22.Text = resources.GetString("Label22.Text")
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Font = New System.Drawing.Font("Tahoma", 12.75!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label21.Location = New System.Drawing.Point(43, 14)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(564, 27)
        Me.Label21.TabIndex = 204
        Me.Label21.Text = "Zenith Sync has changed. Please read before proceeding"
        Me.ToolTip1.SetToolTip(Me.Label21, "Will set the PrefSupp to the 6 Digit supplier code... eg: Top Gun: 100115")
        '
        'LinkLabel3
        '
        Me.LinkLabel3.AutoSize = True
        Me.LinkLabel3.BackColor = System.Drawing.Color.Transparent
        Me.LinkLabel3.Cursor = System.Windows.Forms.Cursors.Hand
        Me.LinkLabel3.Location = New System.Drawing.Point(131, 523)
        Me.LinkLabel3.Name = "LinkLabel3"
        Me.LinkLabel3.Size = New System.Drawing.Size(112, 18)
        Me.LinkLabel3.TabIndex = 206
        Me.LinkLabel3.TabStop = True
        Me.LinkLabel3.Text = "View Sync Rules"
        Me.ToolTip1.SetToolTip(Me.LinkLabel3, "View a PDF of all available Suppliers")
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ToolStrip1.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.prgStatus, Me.lblAltIP})
        Me.ToolStrip1.Location = New System.Drawing.Point(3, 552)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(616, 41)
        Me.ToolStrip1.TabIndex = 181
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'prgStatus
        '
        Me.prgStatus.Name = "prgStatus"
        Me.prgStatus.Size = New System.Drawing.Size(350, 38)
        '
        'lblAltIP
        '
        Me.lblAltIP.ForeColor = System.Drawing.Color.DimGray
        Me.lblAltIP.Name = "lblAltIP"
        Me.lblAltIP.Size = New System.Drawing.Size(18, 38)
        Me.lblAltIP.Text = "..."
        '
        'fraOptions
        '
        Me.fraOptions.BackColor = System.Drawing.Color.Silver
        Me.fraOptions.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.fraOptions.Controls.Add(Me.chkOptimise)
        Me.fraOptions.Controls.Add(Me.chkInitialiseSKU)
        Me.fraOptions.Controls.Add(Me.chkChangePart)
        Me.fraOptions.Controls.Add(Me.lblUsePackSize)
        Me.fraOptions.Controls.Add(Me.Panel5)
        Me.fraOptions.Controls.Add(Me.txtPrefSupp)
        Me.fraOptions.Controls.Add(Me.chkUsePackSize)
        Me.fraOptions.Controls.Add(Me.chkUpdateSKU)
        Me.fraOptions.Controls.Add(Me.chkCoreLines)
        Me.fraOptions.Controls.Add(Me.txtSuppName)
        Me.fraOptions.Controls.Add(Me.txtCompanyName)
        Me.fraOptions.Controls.Add(Me.chkCurrCost)
        Me.fraOptions.Controls.Add(Me.chkDescr)
        Me.fraOptions.Controls.Add(Me.chkPriceF)
        Me.fraOptions.Controls.Add(Me.btnAssignPriceF)
        Me.fraOptions.Controls.Add(Me.chkUpdateRefFile)
        Me.fraOptions.Controls.Add(Me.chkUpdateAltF7)
        Me.fraOptions.Controls.Add(Me.chkBrand)
        Me.fraOptions.Controls.Add(Me.Panel2)
        Me.fraOptions.Controls.Add(Me.PictureBox2)
        Me.fraOptions.Controls.Add(Me.picFenroRex)
        Me.fraOptions.Controls.Add(Me.Label17)
        Me.fraOptions.Controls.Add(Me.chkCoreGroups)
        Me.fraOptions.Location = New System.Drawing.Point(5, 7)
        Me.fraOptions.Name = "fraOptions"
        Me.fraOptions.Size = New System.Drawing.Size(614, 382)
        Me.fraOptions.TabIndex = 180
        '
        'chkOptimise
        '
        Me.chkOptimise.AutoSize = True
        Me.chkOptimise.Enabled = False
        Me.chkOptimise.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.chkOptimise.Location = New System.Drawing.Point(193, 113)
        Me.chkOptimise.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.chkOptimise.Name = "chkOptimise"
        Me.chkOptimise.Size = New System.Drawing.Size(91, 24)
        Me.chkOptimise.TabIndex = 211
        Me.chkOptimise.Text = "Optimise"
        Me.chkOptimise.UseVisualStyleBackColor = True
        '
        'chkInitialiseSKU
        '
        Me.chkInitialiseSKU.AutoSize = True
        Me.chkInitialiseSKU.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.chkInitialiseSKU.Location = New System.Drawing.Point(9, 258)
        Me.chkInitialiseSKU.Name = "chkInitialiseSKU"
        Me.chkInitialiseSKU.Size = New System.Drawing.Size(123, 24)
        Me.chkInitialiseSKU.TabIndex = 210
        Me.chkInitialiseSKU.Text = "Initialise SKUs"
        Me.ToolTip1.SetToolTip(Me.chkInitialiseSKU, "Deletes all SKU's first, then reassigns them via Primary or Alternate Barcode...")
        Me.chkInitialiseSKU.UseVisualStyleBackColor = True
        '
        'chkChangePart
        '
        Me.chkChangePart.AutoSize = True
        Me.chkChangePart.Checked = True
        Me.chkChangePart.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkChangePart.Enabled = False
        Me.chkChangePart.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.chkChangePart.Location = New System.Drawing.Point(279, 254)
        Me.chkChangePart.Name = "chkChangePart"
        Me.chkChangePart.Size = New System.Drawing.Size(298, 24)
        Me.chkChangePart.TabIndex = 209
        Me.chkChangePart.Text = "Auto change Part Number based on SKU"
        Me.chkChangePart.UseVisualStyleBackColor = True
        '
        'lblUsePackSize
        '
        Me.lblUsePackSize.AutoSize = True
        Me.lblUsePackSize.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblUsePackSize.Location = New System.Drawing.Point(27, 233)
        Me.lblUsePackSize.Name = "lblUsePackSize"
        Me.lblUsePackSize.Size = New System.Drawing.Size(143, 20)
        Me.lblUsePackSize.TabIndex = 208
        Me.lblUsePackSize.Text = "Update Packsize Qty"
        '
        'Panel5
        '
        Me.Panel5.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel5.Controls.Add(Me.LinkLabel2)
        Me.Panel5.Controls.Add(Me.chkPrefSuppALL)
        Me.Panel5.Controls.Add(Me.Label20)
        Me.Panel5.Controls.Add(Me.chkDTSSupp)
        Me.Panel5.Controls.Add(Me.chkORDSupp)
        Me.Panel5.Controls.Add(Me.Label16)
        Me.Panel5.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Panel5.Location = New System.Drawing.Point(9, 287)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.Size = New System.Drawing.Size(594, 79)
        Me.Panel5.TabIndex = 207
        '
        'LinkLabel2
        '
        Me.LinkLabel2.AutoSize = True
        Me.LinkLabel2.BackColor = System.Drawing.Color.Transparent
        Me.LinkLabel2.Cursor = System.Windows.Forms.Cursors.Hand
        Me.LinkLabel2.Location = New System.Drawing.Point(411, 43)
        Me.LinkLabel2.Name = "LinkLabel2"
        Me.LinkLabel2.Size = New System.Drawing.Size(165, 20)
        Me.LinkLabel2.TabIndex = 205
        Me.LinkLabel2.TabStop = True
        Me.LinkLabel2.Text = "CYTALIN Suppliers Codes"
        Me.ToolTip1.SetToolTip(Me.LinkLabel2, "View a PDF of all available Suppliers")
        '
        'chkPrefSuppALL
        '
        Me.chkPrefSuppALL.AutoSize = True
        Me.chkPrefSuppALL.Checked = True
        Me.chkPrefSuppALL.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkPrefSuppALL.Location = New System.Drawing.Point(19, 14)
        Me.chkPrefSuppALL.Name = "chkPrefSuppALL"
        Me.chkPrefSuppALL.Size = New System.Drawing.Size(515, 24)
        Me.chkPrefSuppALL.TabIndex = 191
        Me.chkPrefSuppALL.Text = "Make Northwind Parts Preferred Supplier where status is STK (ranged)."
        Me.chkPrefSuppALL.UseVisualStyleBackColor = True
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(393, 43)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(23, 20)
        Me.Label20.TabIndex = 206
        Me.Label20.Text = "to"
        Me.ToolTip1.SetToolTip(Me.Label20, "Will set the PrefSupp to the 6 Digit supplier code... eg: Top Gun: 100115")
        '
        'chkDTSSupp
        '
        Me.chkDTSSupp.AutoSize = True
        Me.chkDTSSupp.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.chkDTSSupp.Location = New System.Drawing.Point(166, 42)
        Me.chkDTSSupp.Name = "chkDTSSupp"
        Me.chkDTSSupp.Size = New System.Drawing.Size(94, 24)
        Me.chkDTSSupp.TabIndex = 201
        Me.chkDTSSupp.Text = "DTS Lines"
        Me.ToolTip1.SetToolTip(Me.chkDTSSupp, "Will set the PrefSupp to the 6 Digit supplier code... eg: Top Gun: 100115")
        Me.chkDTSSupp.UseVisualStyleBackColor = True
        '
        'chkORDSupp
        '
        Me.chkORDSupp.AutoSize = True
        Me.chkORDSupp.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.chkORDSupp.Location = New System.Drawing.Point(295, 42)
        Me.chkORDSupp.Name = "chkORDSupp"
        Me.chkORDSupp.Size = New System.Drawing.Size(99, 24)
        Me.chkORDSupp.TabIndex = 202
        Me.chkORDSupp.Text = "ORD Lines"
        Me.ToolTip1.SetToolTip(Me.chkORDSupp, "Will set the PrefSupp to the 6 Digit supplier code... eg: Top Gun: 100115")
        Me.chkORDSupp.UseVisualStyleBackColor = True
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(15, 43)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(136, 20)
        Me.Label16.TabIndex = 203
        Me.Label16.Text = "Upate PrefSupp for"
        Me.ToolTip1.SetToolTip(Me.Label16, "Will set the PrefSupp to the 6 Digit supplier code... eg: Top Gun: 100115")
        '
        'txtPrefSupp
        '
        Me.txtPrefSupp.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtPrefSupp.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPrefSupp.ForeColor = System.Drawing.Color.DimGray
        Me.txtPrefSupp.Location = New System.Drawing.Point(146, 41)
        Me.txtPrefSupp.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.txtPrefSupp.Name = "txtPrefSupp"
        Me.txtPrefSupp.ReadOnly = True
        Me.txtPrefSupp.Size = New System.Drawing.Size(288, 25)
        Me.txtPrefSupp.TabIndex = 199
        Me.txtPrefSupp.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'chkUsePackSize
        '
        Me.chkUsePackSize.AutoSize = True
        Me.chkUsePackSize.Enabled = False
        Me.chkUsePackSize.Font = New System.Drawing.Font("Tahoma", 9.0!)
        Me.chkUsePackSize.Location = New System.Drawing.Point(9, 234)
        Me.chkUsePackSize.Name = "chkUsePackSize"
        Me.chkUsePackSize.Size = New System.Drawing.Size(18, 17)
        Me.chkUsePackSize.TabIndex = 198
        Me.ToolTip1.SetToolTip(Me.chkUsePackSize, "Imports the Packsize Qty and unit Cost")
        Me.chkUsePackSize.UseVisualStyleBackColor = True
        '
        'chkUpdateSKU
        '
        Me.chkUpdateSKU.AutoSize = True
        Me.chkUpdateSKU.Checked = True
        Me.chkUpdateSKU.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkUpdateSKU.Enabled = False
        Me.chkUpdateSKU.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.chkUpdateSKU.Location = New System.Drawing.Point(9, 173)
        Me.chkUpdateSKU.Name = "chkUpdateSKU"
        Me.chkUpdateSKU.Size = New System.Drawing.Size(111, 24)
        Me.chkUpdateSKU.TabIndex = 197
        Me.chkUpdateSKU.Text = "Update SKU"
        Me.chkUpdateSKU.UseVisualStyleBackColor = True
        '
        'chkCoreLines
        '
        Me.chkCoreLines.AutoSize = True
        Me.chkCoreLines.Checked = True
        Me.chkCoreLines.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCoreLines.Enabled = False
        Me.chkCoreLines.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.chkCoreLines.Location = New System.Drawing.Point(279, 141)
        Me.chkCoreLines.Name = "chkCoreLines"
        Me.chkCoreLines.Size = New System.Drawing.Size(224, 24)
        Me.chkCoreLines.TabIndex = 196
        Me.chkCoreLines.Text = "Import CORE Range Products"
        Me.ToolTip1.SetToolTip(Me.chkCoreLines, "Will Import all JalsaTia Core products and Tick the ""CORE"" option in Product Contro" & _
        "l")
        Me.chkCoreLines.UseVisualStyleBackColor = True
        '
        'txtSuppName
        '
        Me.txtSuppName.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtSuppName.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSuppName.ForeColor = System.Drawing.Color.DimGray
        Me.txtSuppName.Location = New System.Drawing.Point(146, 68)
        Me.txtSuppName.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.txtSuppName.Name = "txtSuppName"
        Me.txtSuppName.ReadOnly = True
        Me.txtSuppName.Size = New System.Drawing.Size(288, 25)
        Me.txtSuppName.TabIndex = 174
        Me.txtSuppName.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtCompanyName
        '
        Me.txtCompanyName.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtCompanyName.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCompanyName.ForeColor = System.Drawing.Color.DimGray
        Me.txtCompanyName.Location = New System.Drawing.Point(146, 14)
        Me.txtCompanyName.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.txtCompanyName.Name = "txtCompanyName"
        Me.txtCompanyName.ReadOnly = True
        Me.txtCompanyName.Size = New System.Drawing.Size(288, 25)
        Me.txtCompanyName.TabIndex = 175
        Me.txtCompanyName.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'chkCurrCost
        '
        Me.chkCurrCost.AutoSize = True
        Me.chkCurrCost.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.chkCurrCost.Location = New System.Drawing.Point(279, 199)
        Me.chkCurrCost.Name = "chkCurrCost"
        Me.chkCurrCost.Size = New System.Drawing.Size(140, 24)
        Me.chkCurrCost.TabIndex = 195
        Me.chkCurrCost.Text = "Update CurrCost"
        Me.chkCurrCost.UseVisualStyleBackColor = True
        '
        'chkDescr
        '
        Me.chkDescr.AutoSize = True
        Me.chkDescr.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.chkDescr.Location = New System.Drawing.Point(9, 142)
        Me.chkDescr.Name = "chkDescr"
        Me.chkDescr.Size = New System.Drawing.Size(160, 24)
        Me.chkDescr.TabIndex = 194
        Me.chkDescr.Text = "Update Description"
        Me.chkDescr.UseVisualStyleBackColor = True
        '
        'chkPriceF
        '
        Me.chkPriceF.AutoSize = True
        Me.chkPriceF.Checked = True
        Me.chkPriceF.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkPriceF.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.chkPriceF.Location = New System.Drawing.Point(279, 226)
        Me.chkPriceF.Name = "chkPriceF"
        Me.chkPriceF.Size = New System.Drawing.Size(248, 24)
        Me.chkPriceF.TabIndex = 192
        Me.chkPriceF.Text = "Update Product Price F with RRP "
        Me.chkPriceF.UseVisualStyleBackColor = True
        '
        'btnAssignPriceF
        '
        Me.btnAssignPriceF.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.btnAssignPriceF.Location = New System.Drawing.Point(533, 224)
        Me.btnAssignPriceF.Name = "btnAssignPriceF"
        Me.btnAssignPriceF.Size = New System.Drawing.Size(70, 26)
        Me.btnAssignPriceF.Text = "Assign"
        Me.btnAssignPriceF.UseVisualStyleBackColor = True
        '
        'chkUpdateRefFile
        '
        Me.chkUpdateRefFile.AutoSize = True
        Me.chkUpdateRefFile.Checked = True
        Me.chkUpdateRefFile.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkUpdateRefFile.Enabled = False
        Me.chkUpdateRefFile.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.chkUpdateRefFile.Location = New System.Drawing.Point(9, 113)
        Me.chkUpdateRefFile.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.chkUpdateRefFile.Name = "chkUpdateRefFile"
        Me.chkUpdateRefFile.Size = New System.Drawing.Size(177, 24)
        Me.chkUpdateRefFile.TabIndex = 189
        Me.chkUpdateRefFile.Text = "Update Reference File"
        Me.chkUpdateRefFile.UseVisualStyleBackColor = True
        '
        'chkUpdateAltF7
        '
        Me.chkUpdateAltF7.AutoSize = True
        Me.chkUpdateAltF7.Checked = True
        Me.chkUpdateAltF7.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkUpdateAltF7.Enabled = False
        Me.chkUpdateAltF7.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.chkUpdateAltF7.Location = New System.Drawing.Point(279, 113)
        Me.chkUpdateAltF7.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.chkUpdateAltF7.Name = "chkUpdateAltF7"
        Me.chkUpdateAltF7.Size = New System.Drawing.Size(229, 24)
        Me.chkUpdateAltF7.TabIndex = 190
        Me.chkUpdateAltF7.Text = "Update Alternate Suppliers F7"
        Me.chkUpdateAltF7.UseVisualStyleBackColor = True
        '
        'chkBrand
        '
        Me.chkBrand.AutoSize = True
        Me.chkBrand.Checked = True
        Me.chkBrand.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkBrand.Enabled = False
        Me.chkBrand.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.chkBrand.Location = New System.Drawing.Point(9, 202)
        Me.chkBrand.Name = "chkBrand"
        Me.chkBrand.Size = New System.Drawing.Size(224, 24)
        Me.chkBrand.TabIndex = 193
        Me.chkBrand.Text = "Update Codefield with Brand"
        Me.chkBrand.UseVisualStyleBackColor = True
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.Color.White
        Me.Panel2.Location = New System.Drawing.Point(3, 102)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(600, 1)
        Me.Panel2.TabIndex = 188
        '
        'PictureBox2
        '
        Me.PictureBox2.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.PictureBox2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.PictureBox2.Image = CType(resources.GetObject("PictureBox2.Image"), System.Drawing.Image)
        Me.PictureBox2.Location = New System.Drawing.Point(440, 18)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(163, 75)
        Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox2.TabIndex = 180
        Me.PictureBox2.TabStop = False
        '
        'picFenroRex
        '
        Me.picFenroRex.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.picFenroRex.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.picFenroRex.Image = CType(resources.GetObject("picFenroRex.Image"), System.Drawing.Image)
        Me.picFenroRex.Location = New System.Drawing.Point(5, 8)
        Me.picFenroRex.Name = "picFenroRex"
        Me.picFenroRex.Size = New System.Drawing.Size(135, 88)
        Me.picFenroRex.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picFenroRex.TabIndex = 179
        Me.picFenroRex.TabStop = False
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Label17.ForeColor = System.Drawing.Color.DimGray
        Me.Label17.Location = New System.Drawing.Point(437, 199)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(136, 20)
        Me.Label17.TabIndex = 200
        Me.Label17.Text = " (Product Ctrl && F7)"
        '
        'chkCoreGroups
        '
        Me.chkCoreGroups.AutoSize = True
        Me.chkCoreGroups.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.chkCoreGroups.Location = New System.Drawing.Point(292, 169)
        Me.chkCoreGroups.Name = "chkCoreGroups"
        Me.chkCoreGroups.Size = New System.Drawing.Size(307, 24)
        Me.chkCoreGroups.TabIndex = 204
        Me.chkCoreGroups.Text = "Use NP Grp/SubGrp for newly added lines"
        Me.ToolTip1.SetToolTip(Me.chkCoreGroups, "If Unticked, will set GrpCode = ZZ and Subgroup = CORE for newly added lines only." & _
        "")
        Me.chkCoreGroups.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Image = CType(resources.GetObject("btnCancel.Image"), System.Drawing.Image)
        Me.btnCancel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCancel.Location = New System.Drawing.Point(390, 499)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(89, 40)
        Me.btnCancel.TabIndex = 170
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnUpdate
        '
        Me.btnUpdate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnUpdate.Image = CType(resources.GetObject("btnUpdate.Image"), System.Drawing.Image)
        Me.btnUpdate.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnUpdate.Location = New System.Drawing.Point(495, 499)
        Me.btnUpdate.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(117, 40)
        Me.btnUpdate.TabIndex = 166
        Me.btnUpdate.Text = "Start Sync "
        Me.btnUpdate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.txtBarCodeNoMatch)
        Me.GroupBox2.Controls.Add(Me.Label10)
        Me.GroupBox2.Controls.Add(Me.txtBarcodeMatch)
        Me.GroupBox2.Controls.Add(Me.Label9)
        Me.GroupBox2.Controls.Add(Me.txtLastUpd)
        Me.GroupBox2.Controls.Add(Me.Label8)
        Me.GroupBox2.Controls.Add(Me.txtCurrentProcess)
        Me.GroupBox2.Controls.Add(Me.txtPartsScanned)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.txtStartTime)
        Me.GroupBox2.Controls.Add(Me.txtFinishTime)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox2.Location = New System.Drawing.Point(7, 383)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(612, 111)
        Me.GroupBox2.TabIndex = 173
        Me.GroupBox2.TabStop = False
        '
        'txtBarCodeNoMatch
        '
        Me.txtBarCodeNoMatch.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtBarCodeNoMatch.Location = New System.Drawing.Point(292, 76)
        Me.txtBarCodeNoMatch.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.txtBarCodeNoMatch.Name = "txtBarCodeNoMatch"
        Me.txtBarCodeNoMatch.ReadOnly = True
        Me.txtBarCodeNoMatch.Size = New System.Drawing.Size(106, 27)
        Me.txtBarCodeNoMatch.TabIndex = 167
        Me.txtBarCodeNoMatch.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Arial", 8.25!)
        Me.Label10.Location = New System.Drawing.Point(217, 80)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(63, 16)
        Me.Label10.TabIndex = 166
        Me.Label10.Text = "Not Valid"
        '
        'txtBarcodeMatch
        '
        Me.txtBarcodeMatch.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtBarcodeMatch.Location = New System.Drawing.Point(122, 76)
        Me.txtBarcodeMatch.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.txtBarcodeMatch.Name = "txtBarcodeMatch"
        Me.txtBarcodeMatch.ReadOnly = True
        Me.txtBarcodeMatch.Size = New System.Drawing.Size(84, 27)
        Me.txtBarcodeMatch.TabIndex = 165
        Me.txtBarcodeMatch.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Arial", 8.25!)
        Me.Label9.Location = New System.Drawing.Point(6, 80)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(62, 16)
        Me.Label9.TabIndex = 164
        Me.Label9.Text = "Matched"
        '
        'txtLastUpd
        '
        Me.txtLastUpd.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtLastUpd.Location = New System.Drawing.Point(513, 15)
        Me.txtLastUpd.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.txtLastUpd.Name = "txtLastUpd"
        Me.txtLastUpd.ReadOnly = True
        Me.txtLastUpd.Size = New System.Drawing.Size(95, 27)
        Me.txtLastUpd.TabIndex = 162
        Me.txtLastUpd.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(419, 19)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(92, 16)
        Me.Label8.TabIndex = 163
        Me.Label8.Text = "Last Updated"
        '
        'txtCurrentProcess
        '
        Me.txtCurrentProcess.BackColor = System.Drawing.SystemColors.Control
        Me.txtCurrentProcess.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtCurrentProcess.Location = New System.Drawing.Point(122, 16)
        Me.txtCurrentProcess.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.txtCurrentProcess.Name = "txtCurrentProcess"
        Me.txtCurrentProcess.ReadOnly = True
        Me.txtCurrentProcess.Size = New System.Drawing.Size(276, 27)
        Me.txtCurrentProcess.TabIndex = 156
        Me.txtCurrentProcess.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtPartsScanned
        '
        Me.txtPartsScanned.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtPartsScanned.Location = New System.Drawing.Point(122, 44)
        Me.txtPartsScanned.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.txtPartsScanned.Name = "txtPartsScanned"
        Me.txtPartsScanned.ReadOnly = True
        Me.txtPartsScanned.Size = New System.Drawing.Size(276, 27)
        Me.txtPartsScanned.TabIndex = 154
        Me.txtPartsScanned.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Arial", 8.25!)
        Me.Label3.Location = New System.Drawing.Point(6, 48)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(101, 16)
        Me.Label3.TabIndex = 155
        Me.Label3.Text = "Parts Scanned"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Arial", 8.25!)
        Me.Label4.Location = New System.Drawing.Point(6, 17)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(111, 16)
        Me.Label4.TabIndex = 157
        Me.Label4.Text = "Current Process"
        '
        'txtStartTime
        '
        Me.txtStartTime.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtStartTime.Location = New System.Drawing.Point(422, 43)
        Me.txtStartTime.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.txtStartTime.Name = "txtStartTime"
        Me.txtStartTime.ReadOnly = True
        Me.txtStartTime.Size = New System.Drawing.Size(186, 27)
        Me.txtStartTime.TabIndex = 158
        Me.txtStartTime.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtFinishTime
        '
        Me.txtFinishTime.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtFinishTime.Location = New System.Drawing.Point(422, 75)
        Me.txtFinishTime.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.txtFinishTime.Name = "txtFinishTime"
        Me.txtFinishTime.ReadOnly = True
        Me.txtFinishTime.Size = New System.Drawing.Size(186, 27)
        Me.txtFinishTime.TabIndex = 160
        Me.txtFinishTime.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Arial", 8.25!)
        Me.Label5.Location = New System.Drawing.Point(369, 52)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(0, 16)
        Me.Label5.TabIndex = 159
        '
        'radFullSync
        '
        Me.radFullSync.AutoSize = True
        Me.radFullSync.Location = New System.Drawing.Point(22, 532)
        Me.radFullSync.Name = "radFullSync"
        Me.radFullSync.Size = New System.Drawing.Size(85, 22)
        Me.radFullSync.TabIndex = 183
        Me.radFullSync.Text = "Full Sync"
        Me.ToolTip1.SetToolTip(Me.radFullSync, "Update all Products in reference file, regardless if they have been modified rece" & _
        "ntly or not" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "(Approx 10-15mins)")
        Me.radFullSync.UseVisualStyleBackColor = True
        '
        'radQuickSync
        '
        Me.radQuickSync.AutoSize = True
        Me.radQuickSync.Checked = True
        Me.radQuickSync.Location = New System.Drawing.Point(22, 501)
        Me.radQuickSync.Name = "radQuickSync"
        Me.radQuickSync.Size = New System.Drawing.Size(100, 22)
        Me.radQuickSync.TabIndex = 182
        Me.radQuickSync.TabStop = True
        Me.radQuickSync.Text = "Quick Sync"
        Me.ToolTip1.SetToolTip(Me.radQuickSync, "Only reads product changes since last Sync...   " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "(Approx 5mins or less)")
        Me.radQuickSync.UseVisualStyleBackColor = True
        '
        'TabPage3
        '
        Me.TabPage3.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage3.Controls.Add(Me.chkRetailCalc)
        Me.TabPage3.Controls.Add(Me.Label13)
        Me.TabPage3.Controls.Add(Me.btnSendSales)
        Me.TabPage3.Controls.Add(Me.chkSaveDX)
        Me.TabPage3.Controls.Add(Me.lblStatus)
        Me.TabPage3.Controls.Add(Me.txtStatus)
        Me.TabPage3.Controls.Add(Me.GroupBox1)
        Me.TabPage3.Location = New System.Drawing.Point(4, 27)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(622, 596)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "     Send Sales Data     "
        '
        'chkRetailCalc
        '
        Me.chkRetailCalc.AutoSize = True
        Me.chkRetailCalc.Location = New System.Drawing.Point(43, 537)
        Me.chkRetailCalc.Name = "chkRetailCalc"
        Me.chkRetailCalc.Size = New System.Drawing.Size(238, 22)
        Me.chkRetailCalc.TabIndex = 169
        Me.chkRetailCalc.Text = "Retail/Trade via Customer Code"
        Me.ToolTip1.SetToolTip(Me.chkRetailCalc, "Tick this option to determine the Retail / Trade break up " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "from Customer control > Type dropd" & _
        "own." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Otherwise it is based on payment ty" & _
        "pe from POS." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Account = Trade  / All other payments = Retail")
        Me.chkRetailCalc.UseVisualStyleBackColor = True
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label13.Location = New System.Drawing.Point(43, 239)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(50, 17)
        Me.Label13.TabIndex = 168
        Me.Label13.Text = "Status"
        '
        'btnSendSales
        '
        Me.btnSendSales.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSendSales.Image = CType(resources.GetObject("btnSendSales.Image"), System.Drawing.Image)
        Me.btnSendSales.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSendSales.Location = New System.Drawing.Point(446, 532)
        Me.btnSendSales.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.btnSendSales.Name = "btnSendSales"
        Me.btnSendSales.Size = New System.Drawing.Size(155, 40)
        Me.btnSendSales.TabIndex = 167
        Me.btnSendSales.Text = "Send Sales    "
        Me.btnSendSales.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnSendSales.UseVisualStyleBackColor = True
        '
        'chkSaveDX
        '
        Me.chkSaveDX.AutoSize = True
        Me.chkSaveDX.Location = New System.Drawing.Point(43, 566)
        Me.chkSaveDX.Name = "chkSaveDX"
        Me.chkSaveDX.Size = New System.Drawing.Size(197, 22)
        Me.chkSaveDX.TabIndex = 74
        Me.chkSaveDX.Text = "Save DX Tranmission Log"
        Me.chkSaveDX.UseVisualStyleBackColor = True
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Font = New System.Drawing.Font("Arial", 10.0!)
        Me.lblStatus.ForeColor = System.Drawing.Color.Red
        Me.lblStatus.Location = New System.Drawing.Point(91, 236)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(357, 19)
        Me.lblStatus.TabIndex = 15
        Me.lblStatus.Text = "Error sending transactions; Try sending again..."
        Me.lblStatus.Visible = False
        '
        'txtStatus
        '
        Me.txtStatus.BackColor = System.Drawing.Color.White
        Me.txtStatus.Location = New System.Drawing.Point(43, 261)
        Me.txtStatus.Multiline = True
        Me.txtStatus.Name = "txtStatus"
        Me.txtStatus.ReadOnly = True
        Me.txtStatus.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtStatus.Size = New System.Drawing.Size(558, 261)
        Me.txtStatus.TabIndex = 14
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lblCsgn)
        Me.GroupBox1.Controls.Add(Me.cboCsgnArea)
        Me.GroupBox1.Controls.Add(Me.radFromLastBatch)
        Me.GroupBox1.Controls.Add(Me.radReportPeriod)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.Label12)
        Me.GroupBox1.Controls.Add(Me.pckToDate)
        Me.GroupBox1.Controls.Add(Me.pckFromDate)
        Me.GroupBox1.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.GroupBox1.Location = New System.Drawing.Point(46, 18)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(555, 214)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        '
        'lblCsgn
        '
        Me.lblCsgn.AutoSize = True
        Me.lblCsgn.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCsgn.Location = New System.Drawing.Point(71, 167)
        Me.lblCsgn.Name = "lblCsgn"
        Me.lblCsgn.Size = New System.Drawing.Size(55, 17)
        Me.lblCsgn.TabIndex = 71
        Me.lblCsgn.Text = "Branch"
        Me.lblCsgn.Visible = False
        '
        'cboCsgnArea
        '
        Me.cboCsgnArea.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCsgnArea.FormattingEnabled = True
        Me.cboCsgnArea.Location = New System.Drawing.Point(157, 166)
        Me.cboCsgnArea.Name = "cboCsgnArea"
        Me.cboCsgnArea.Size = New System.Drawing.Size(224, 26)
        Me.cboCsgnArea.TabIndex = 70
        Me.cboCsgnArea.Visible = False
        '
        'radFromLastBatch
        '
        Me.radFromLastBatch.AutoSize = True
        Me.radFromLastBatch.Checked = True
        Me.radFromLastBatch.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.radFromLastBatch.Location = New System.Drawing.Point(243, 32)
        Me.radFromLastBatch.Name = "radFromLastBatch"
        Me.radFromLastBatch.Size = New System.Drawing.Size(138, 21)
        Me.radFromLastBatch.TabIndex = 69
        Me.radFromLastBatch.TabStop = True
        Me.radFromLastBatch.Text = "From Last Batch"
        Me.radFromLastBatch.UseVisualStyleBackColor = True
        '
        'radReportPeriod
        '
        Me.radReportPeriod.AutoSize = True
        Me.radReportPeriod.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.radReportPeriod.Location = New System.Drawing.Point(74, 32)
        Me.radReportPeriod.Name = "radReportPeriod"
        Me.radReportPeriod.Size = New System.Drawing.Size(119, 21)
        Me.radReportPeriod.TabIndex = 68
        Me.radReportPeriod.Text = "Report Period"
        Me.radReportPeriod.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(71, 122)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(23, 17)
        Me.Label6.TabIndex = 67
        Me.Label6.Text = "To"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.Location = New System.Drawing.Point(71, 79)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(43, 17)
        Me.Label12.TabIndex = 66
        Me.Label12.Text = "From"
        '
        'pckToDate
        '
        Me.pckToDate.Location = New System.Drawing.Point(157, 125)
        Me.pckToDate.Name = "pckToDate"
        Me.pckToDate.Size = New System.Drawing.Size(224, 26)
        Me.pckToDate.TabIndex = 65
        '
        'pckFromDate
        '
        Me.pckFromDate.Location = New System.Drawing.Point(157, 79)
        Me.pckFromDate.Name = "pckFromDate"
        Me.pckFromDate.Size = New System.Drawing.Size(224, 26)
        Me.pckFromDate.TabIndex = 64
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage2.Controls.Add(Me.GroupBox3)
        Me.TabPage2.Controls.Add(Me.ReportViewer1)
        Me.TabPage2.Location = New System.Drawing.Point(4, 27)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(622, 596)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "     Reports     "
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.btnCatOrdForm)
        Me.GroupBox3.Controls.Add(Me.Label28)
        Me.GroupBox3.Controls.Add(Me.dteToCleanse)
        Me.GroupBox3.Controls.Add(Me.optCleanse)
        Me.GroupBox3.Controls.Add(Me.optSlowMoving)
        Me.GroupBox3.Controls.Add(Me.dtSuperseded)
        Me.GroupBox3.Controls.Add(Me.optNLA)
        Me.GroupBox3.Controls.Add(Me.chkNotInStock)
        Me.GroupBox3.Controls.Add(Me.chkInStock)
        Me.GroupBox3.Controls.Add(Me.radSuperSession)
        Me.GroupBox3.Controls.Add(Me.radCorePartDiff)
        Me.GroupBox3.Controls.Add(Me.radPrimaryPartDiff)
        Me.GroupBox3.Controls.Add(Me.GroupBox4)
        Me.GroupBox3.Controls.Add(Me.radCorePartMatch)
        Me.GroupBox3.Controls.Add(Me.optCoreAddRem)
        Me.GroupBox3.Controls.Add(Me.chkABCoreOnly)
        Me.GroupBox3.Controls.Add(Me.optCoreLines)
        Me.GroupBox3.Controls.Add(Me.chkStocked)
        Me.GroupBox3.Controls.Add(Me.txtReportStatus)
        Me.GroupBox3.Controls.Add(Me.btnReport)
        Me.GroupBox3.Controls.Add(Me.optPrice)
        Me.GroupBox3.Controls.Add(Me.optCost)
        Me.GroupBox3.Controls.Add(Me.optPrefSupp)
        Me.GroupBox3.Controls.Add(Me.optMissing)
        Me.GroupBox3.Controls.Add(Me.Label11)
        Me.GroupBox3.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox3.Location = New System.Drawing.Point(6, 7)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(610, 586)
        Me.GroupBox3.TabIndex = 14
        Me.GroupBox3.TabStop = False
        '
        'btnCatOrdForm
        '
        Me.btnCatOrdForm.Image = CType(resources.GetObject("btnCatOrdForm.Image"), System.Drawing.Image)
        Me.btnCatOrdForm.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCatOrdForm.Location = New System.Drawing.Point(407, 25)
        Me.btnCatOrdForm.Name = "btnCatOrdForm"
        Me.btnCatOrdForm.Size = New System.Drawing.Size(197, 39)
        Me.btnCatOrdForm.TabIndex = 174
        Me.btnCatOrdForm.Text = "Catalogue Order Report"
        Me.btnCatOrdForm.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnCatOrdForm.UseVisualStyleBackColor = True
        '
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.ForeColor = System.Drawing.Color.Gray
        Me.Label28.Location = New System.Drawing.Point(250, 382)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(49, 18)
        Me.Label28.TabIndex = 173
        Me.Label28.Text = "Up To"
        '
        'dteToCleanse
        '
        Me.dteToCleanse.CustomFormat = "dd/MMM/yyyy"
        Me.dteToCleanse.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dteToCleanse.Location = New System.Drawing.Point(305, 377)
        Me.dteToCleanse.Name = "dteToCleanse"
        Me.dteToCleanse.Size = New System.Drawing.Size(103, 26)
        Me.dteToCleanse.TabIndex = 172
        Me.dteToCleanse.Value = New Date(2016, 9, 26, 0, 0, 0, 0)
        '
        'optCleanse
        '
        Me.optCleanse.AutoSize = True
        Me.optCleanse.Location = New System.Drawing.Point(48, 379)
        Me.optCleanse.Name = "optCleanse"
        Me.optCleanse.Size = New System.Drawing.Size(170, 22)
        Me.optCleanse.TabIndex = 171
        Me.optCleanse.Text = "CYTALIN Stock Cleanse"
        Me.ToolTip1.SetToolTip(Me.optCleanse, "Products with Stock and no transactions up to the date provided")
        Me.optCleanse.UseVisualStyleBackColor = True
        '
        'optSlowMoving
        '
        Me.optSlowMoving.AutoSize = True
        Me.optSlowMoving.Location = New System.Drawing.Point(48, 343)
        Me.optSlowMoving.Name = "optSlowMoving"
        Me.optSlowMoving.Size = New System.Drawing.Size(203, 22)
        Me.optSlowMoving.TabIndex = 170
        Me.optSlowMoving.Text = "Slow Moving / Dead Stock "
        Me.ToolTip1.SetToolTip(Me.optSlowMoving, "Products with Stock and no transactions within the last 12 months")
        Me.optSlowMoving.UseVisualStyleBackColor = True
        '
        'dtSuperseded
        '
        Me.dtSuperseded.CustomFormat = "dd/MMM/yyyy"
        Me.dtSuperseded.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtSuperseded.Location = New System.Drawing.Point(272, 168)
        Me.dtSuperseded.Name = "dtSuperseded"
        Me.dtSuperseded.Size = New System.Drawing.Size(113, 26)
        Me.dtSuperseded.TabIndex = 169
        Me.dtSuperseded.Value = New Date(2016, 9, 26, 0, 0, 0, 0)
        '
        'optNLA
        '
        Me.optNLA.AutoSize = True
        Me.optNLA.Location = New System.Drawing.Point(48, 134)
        Me.optNLA.Name = "optNLA"
        Me.optNLA.Size = New System.Drawing.Size(184, 22)
        Me.optNLA.TabIndex = 168
        Me.optNLA.Text = "View Inactive Parts NLA"
        Me.ToolTip1.SetToolTip(Me.optNLA, "View Superseeded Parts from the last 30 Days." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Filters Product Alternates (F7) w" & _
        "ith Supplier code of: ""AB S/S""")
        Me.optNLA.UseVisualStyleBackColor = True
        '
        'chkNotInStock
        '
        Me.chkNotInStock.AutoSize = True
        Me.chkNotInStock.ForeColor = System.Drawing.Color.Gray
        Me.chkNotInStock.Location = New System.Drawing.Point(151, 513)
        Me.chkNotInStock.Name = "chkNotInStock"
        Me.chkNotInStock.Size = New System.Drawing.Size(108, 22)
        Me.chkNotInStock.TabIndex = 167
        Me.chkNotInStock.Text = "Not in Stock"
        Me.ToolTip1.SetToolTip(Me.chkNotInStock, "Filter Products by PrefSupp set to Northwind Parts. " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "This doesn't include Dire" & _
        "ct to Store (DTS) Products.")
        Me.chkNotInStock.UseVisualStyleBackColor = True
        '
        'chkInStock
        '
        Me.chkInStock.AutoSize = True
        Me.chkInStock.ForeColor = System.Drawing.Color.Gray
        Me.chkInStock.Location = New System.Drawing.Point(35, 513)
        Me.chkInStock.Name = "chkInStock"
        Me.chkInStock.Size = New System.Drawing.Size(84, 22)
        Me.chkInStock.TabIndex = 166
        Me.chkInStock.Text = "In Stock"
        Me.ToolTip1.SetToolTip(Me.chkInStock, "Filter Products by PrefSupp set to Northwind Parts. " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "This doesn't include Dire" & _
        "ct to Store (DTS) Products.")
        Me.chkInStock.UseVisualStyleBackColor = True
        '
        'radSuperSession
        '
        Me.radSuperSession.AutoSize = True
        Me.radSuperSession.Location = New System.Drawing.Point(48, 168)
        Me.radSuperSession.Name = "radSuperSession"
        Me.radSuperSession.Size = New System.Drawing.Size(223, 22)
        Me.radSuperSession.TabIndex = 165
        Me.radSuperSession.Text = "View Superseded Parts from :"
        Me.ToolTip1.SetToolTip(Me.radSuperSession, "View Superseeded Parts from the last 30 Days." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Filters Product Alternates (F7) w" & _
        "ith Supplier code of: ""AB S/S""")
        Me.radSuperSession.UseVisualStyleBackColor = True
        '
        'radCorePartDiff
        '
        Me.radCorePartDiff.AutoSize = True
        Me.radCorePartDiff.Location = New System.Drawing.Point(474, 456)
        Me.radCorePartDiff.Name = "radCorePartDiff"
        Me.radCorePartDiff.Size = New System.Drawing.Size(284, 22)
        Me.radCorePartDiff.TabIndex = 164
        Me.radCorePartDiff.Text = "View Core Lines - Supplier Part different"
        Me.ToolTip1.SetToolTip(Me.radCorePartDiff, "Core Lines that have a different Primary Part " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "compared to Supplier Part")
        Me.radCorePartDiff.UseVisualStyleBackColor = True
        Me.radCorePartDiff.Visible = False
        '
        'radPrimaryPartDiff
        '
        Me.radPrimaryPartDiff.AutoSize = True
        Me.radPrimaryPartDiff.Location = New System.Drawing.Point(474, 484)
        Me.radPrimaryPartDiff.Name = "radPrimaryPartDiff"
        Me.radPrimaryPartDiff.Size = New System.Drawing.Size(353, 22)
        Me.radPrimaryPartDiff.TabIndex = 163
        Me.radPrimaryPartDiff.Text = "All Primary Part Numbers different to Supplier Part"
        Me.ToolTip1.SetToolTip(Me.radPrimaryPartDiff, "All Products (inc CORE) that have a different Primary Part " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "compared to Supp" & _
        "lier Part")
        Me.radPrimaryPartDiff.UseVisualStyleBackColor = True
        Me.radPrimaryPartDiff.Visible = False
        '
        'GroupBox4
        '
        Me.GroupBox4.Location = New System.Drawing.Point(34, 416)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(570, 2)
        Me.GroupBox4.TabIndex = 162
        Me.GroupBox4.TabStop = False
        '
        'radCorePartMatch
        '
        Me.radCorePartMatch.AutoSize = True
        Me.radCorePartMatch.Location = New System.Drawing.Point(474, 424)
        Me.radCorePartMatch.Name = "radCorePartMatch"
        Me.radCorePartMatch.Size = New System.Drawing.Size(304, 22)
        Me.radCorePartMatch.TabIndex = 161
        Me.radCorePartMatch.Text = "View Core Lines - Part Number Match only"
        Me.ToolTip1.SetToolTip(Me.radCorePartMatch, "View Core Products that were matched by Part Number only, " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "because SKU and Barcode w" & _
        "ere unavailable.")
        Me.radCorePartMatch.UseVisualStyleBackColor = True
        Me.radCorePartMatch.Visible = False
        '
        'optCoreAddRem
        '
        Me.optCoreAddRem.AutoSize = True
        Me.optCoreAddRem.Location = New System.Drawing.Point(48, 99)
        Me.optCoreAddRem.Name = "optCoreAddRem"
        Me.optCoreAddRem.Size = New System.Drawing.Size(282, 22)
        Me.optCoreAddRem.TabIndex = 159
        Me.optCoreAddRem.Text = "View Core Lines - Added and Removed"
        Me.ToolTip1.SetToolTip(Me.optCoreAddRem, "View Core Products that have recently been added or removed")
        Me.optCoreAddRem.UseVisualStyleBackColor = True
        '
        'chkABCoreOnly
        '
        Me.chkABCoreOnly.AutoSize = True
        Me.chkABCoreOnly.ForeColor = System.Drawing.Color.Gray
        Me.chkABCoreOnly.Location = New System.Drawing.Point(35, 438)
        Me.chkABCoreOnly.Name = "chkABCoreOnly"
        Me.chkABCoreOnly.Size = New System.Drawing.Size(110, 22)
        Me.chkABCoreOnly.TabIndex = 158
        Me.chkABCoreOnly.Text = "CYTALIN Only"
        Me.ToolTip1.SetToolTip(Me.chkABCoreOnly, "Filter Products by PrefSupp set to Northwind Parts. " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "This doesn't include Dire" & _
        "ct to Store (DTS) Products.")
        Me.chkABCoreOnly.UseVisualStyleBackColor = True
        '
        'optCoreLines
        '
        Me.optCoreLines.AutoSize = True
        Me.optCoreLines.Checked = True
        Me.optCoreLines.Location = New System.Drawing.Point(48, 63)
        Me.optCoreLines.Name = "optCoreLines"
        Me.optCoreLines.Size = New System.Drawing.Size(130, 22)
        Me.optCoreLines.TabIndex = 157
        Me.optCoreLines.TabStop = True
        Me.optCoreLines.Text = "View Core Lines"
        Me.ToolTip1.SetToolTip(Me.optCoreLines, "View all Core Products")
        Me.optCoreLines.UseVisualStyleBackColor = True
        '
        'chkStocked
        '
        Me.chkStocked.AutoSize = True
        Me.chkStocked.ForeColor = System.Drawing.Color.Gray
        Me.chkStocked.Location = New System.Drawing.Point(35, 476)
        Me.chkStocked.Name = "chkStocked"
        Me.chkStocked.Size = New System.Drawing.Size(245, 22)
        Me.chkStocked.TabIndex = 156
        Me.chkStocked.Text = "Only Parts Sold in last 12 months"
        Me.ToolTip1.SetToolTip(Me.chkStocked, "Filter Products that have been sold sometime in the last 12 months.")
        Me.chkStocked.UseVisualStyleBackColor = True
        '
        'txtReportStatus
        '
        Me.txtReportStatus.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtReportStatus.Location = New System.Drawing.Point(35, 548)
        Me.txtReportStatus.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.txtReportStatus.Name = "txtReportStatus"
        Me.txtReportStatus.ReadOnly = True
        Me.txtReportStatus.Size = New System.Drawing.Size(241, 26)
        Me.txtReportStatus.TabIndex = 155
        Me.txtReportStatus.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'btnReport
        '
        Me.btnReport.Image = CType(resources.GetObject("btnReport.Image"), System.Drawing.Image)
        Me.btnReport.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnReport.Location = New System.Drawing.Point(330, 541)
        Me.btnReport.Name = "btnReport"
        Me.btnReport.Size = New System.Drawing.Size(145, 39)
        Me.btnReport.TabIndex = 19
        Me.btnReport.Text = "Open Report "
        Me.btnReport.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnReport.UseVisualStyleBackColor = True
        '
        'optPrice
        '
        Me.optPrice.AutoSize = True
        Me.optPrice.Location = New System.Drawing.Point(48, 308)
        Me.optPrice.Name = "optPrice"
        Me.optPrice.Size = New System.Drawing.Size(427, 22)
        Me.optPrice.TabIndex = 18
        Me.optPrice.Text = "Northwind Parts Suggested Retail Price higher than Price A"
        Me.ToolTip1.SetToolTip(Me.optPrice, "Products that have a higher Suggested Retail Price (Price F) compared to your no" & _
        "rmal Retail price (Price A).")
        Me.optPrice.UseVisualStyleBackColor = True
        '
        'optCost
        '
        Me.optCost.AutoSize = True
        Me.optCost.Location = New System.Drawing.Point(48, 274)
        Me.optCost.Name = "optCost"
        Me.optCost.Size = New System.Drawing.Size(372, 22)
        Me.optCost.TabIndex = 17
        Me.optCost.Text = "Northwind Parts Cost lower than Old Current Cost"
        Me.ToolTip1.SetToolTip(Me.optCost, "Products that now have a lower cost than Old Current cost.")
        Me.optCost.UseVisualStyleBackColor = True
        '
        'optPrefSupp
        '
        Me.optPrefSupp.AutoSize = True
        Me.optPrefSupp.Location = New System.Drawing.Point(48, 239)
        Me.optPrefSupp.Name = "optPrefSupp"
        Me.optPrefSupp.Size = New System.Drawing.Size(257, 22)
        Me.optPrefSupp.TabIndex = 16
        Me.optPrefSupp.Text = "All Products with Preferred Supplier "
        Me.ToolTip1.SetToolTip(Me.optPrefSupp, "Products with a Preferred Supplier set to Northwind Parts.")
        Me.optPrefSupp.UseVisualStyleBackColor = True
        '
        'optMissing
        '
        Me.optMissing.AutoSize = True
        Me.optMissing.Location = New System.Drawing.Point(48, 203)
        Me.optMissing.Name = "optMissing"
        Me.optMissing.Size = New System.Drawing.Size(337, 22)
        Me.optMissing.TabIndex = 15
        Me.optMissing.Text = "All Unmatched Products with Preferred Supplier "
        Me.ToolTip1.SetToolTip(Me.optMissing, "Products that are not Supplied by Northwind Parts, " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "but were set to be the Pr" & _
        "eferred Supplier.")
        Me.optMissing.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.ForeColor = System.Drawing.Color.DimGray
        Me.Label11.Location = New System.Drawing.Point(27, 21)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(94, 18)
        Me.Label11.TabIndex = 14
        Me.Label11.Text = "Select Report"
        '
        'ReportViewer1
        '
        Me.ReportViewer1.DocumentMapWidth = 73
        Me.ReportViewer1.Location = New System.Drawing.Point(342, 48)
        Me.ReportViewer1.Name = "ReportViewer1"
        Me.ReportViewer1.Size = New System.Drawing.Size(95, 105)
        Me.ReportViewer1.TabIndex = 76
        Me.ReportViewer1.Visible = False
        '
        'TabPage4
        '
        Me.TabPage4.BackColor = System.Drawing.Color.WhiteSmoke
        Me.TabPage4.Controls.Add(Me.StatusStrip1)
        Me.TabPage4.Controls.Add(Me.LinkLabel1)
        Me.TabPage4.Controls.Add(Me.Panel1)
        Me.TabPage4.Controls.Add(Me.grpAdvance)
        Me.TabPage4.Location = New System.Drawing.Point(4, 27)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage4.Size = New System.Drawing.Size(622, 596)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Text = "      Advanced      "
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.toolProgress, Me.toolStatus})
        Me.StatusStrip1.Location = New System.Drawing.Point(3, 550)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(616, 43)
        Me.StatusStrip1.TabIndex = 72
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'toolProgress
        '
        Me.toolProgress.Name = "toolProgress"
        Me.toolProgress.Size = New System.Drawing.Size(100, 37)
        '
        'toolStatus
        '
        Me.toolStatus.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.toolStatus.Name = "toolStatus"
        Me.toolStatus.Size = New System.Drawing.Size(21, 38)
        Me.toolStatus.Text = "...."
        '
        'LinkLabel1
        '
        Me.LinkLabel1.AutoSize = True
        Me.LinkLabel1.BackColor = System.Drawing.Color.WhiteSmoke
        Me.LinkLabel1.Cursor = System.Windows.Forms.Cursors.Hand
        Me.LinkLabel1.Location = New System.Drawing.Point(29, 526)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(260, 18)
        Me.LinkLabel1.TabIndex = 71
        Me.LinkLabel1.TabStop = True
        Me.LinkLabel1.Text = "Click here to view a PDF of all Suppliers"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Silver
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel1.Controls.Add(Me.Label18)
        Me.Panel1.Controls.Add(Me.txtPwd)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.ForeColor = System.Drawing.Color.Black
        Me.Panel1.Location = New System.Drawing.Point(12, 16)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(604, 60)
        Me.Panel1.TabIndex = 64
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.ForeColor = System.Drawing.Color.Black
        Me.Label18.Location = New System.Drawing.Point(24, 17)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(335, 18)
        Me.Label18.TabIndex = 63
        Me.Label18.Text = "Please contact Zenith Software to activate this tab"
        '
        'txtPwd
        '
        Me.txtPwd.Location = New System.Drawing.Point(498, 14)
        Me.txtPwd.Name = "txtPwd"
        Me.txtPwd.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPwd.Size = New System.Drawing.Size(76, 26)
        Me.txtPwd.TabIndex = 62
        Me.txtPwd.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(423, 18)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(69, 18)
        Me.Label1.TabIndex = 61
        Me.Label1.Text = "Password"
        '
        'grpAdvance
        '
        Me.grpAdvance.Controls.Add(Me.Panel4)
        Me.grpAdvance.Controls.Add(Me.Panel3)
        Me.grpAdvance.Enabled = False
        Me.grpAdvance.Location = New System.Drawing.Point(12, 82)
        Me.grpAdvance.Name = "grpAdvance"
        Me.grpAdvance.Size = New System.Drawing.Size(604, 440)
        Me.grpAdvance.TabIndex = 63
        Me.grpAdvance.TabStop = False
        Me.grpAdvance.Text = "Advance"
        '
        'Panel4
        '
        Me.Panel4.BackColor = System.Drawing.Color.WhiteSmoke
        Me.Panel4.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel4.Controls.Add(Me.Label19)
        Me.Panel4.Controls.Add(Me.RadioButton4)
        Me.Panel4.Controls.Add(Me.btnImportSuppliers)
        Me.Panel4.Location = New System.Drawing.Point(14, 276)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(573, 157)
        Me.Panel4.TabIndex = 71
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label19.ForeColor = System.Drawing.Color.Black
        Me.Label19.Location = New System.Drawing.Point(8, 6)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(552, 38)
        Me.Label19.TabIndex = 71
        Me.Label19.Text = "                      Import and Assign all Northwind Parts Suppliers         " & _
    "            " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "  Does Not assign PrefSupp to Products..."
        Me.Label19.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'RadioButton4
        '
        Me.RadioButton4.AutoSize = True
        Me.RadioButton4.Checked = True
        Me.RadioButton4.Location = New System.Drawing.Point(60, 68)
        Me.RadioButton4.Name = "RadioButton4"
        Me.RadioButton4.Size = New System.Drawing.Size(322, 22)
        Me.RadioButton4.TabIndex = 66
        Me.RadioButton4.TabStop = True
        Me.RadioButton4.Text = "Import Supplier Codes and Names  (6 Digits)"
        Me.RadioButton4.UseVisualStyleBackColor = True
        '
        'btnImportSuppliers
        '
        Me.btnImportSuppliers.Image = CType(resources.GetObject("btnImportSuppliers.Image"), System.Drawing.Image)
        Me.btnImportSuppliers.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnImportSuppliers.Location = New System.Drawing.Point(334, 100)
        Me.btnImportSuppliers.Name = "btnImportSuppliers"
        Me.btnImportSuppliers.Size = New System.Drawing.Size(154, 43)
        Me.btnImportSuppliers.TabIndex = 65
        Me.btnImportSuppliers.Text = "Import Suppliers"
        Me.btnImportSuppliers.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.btnImportSuppliers, "Imports SuppCode, Name and assigns PrefSupp against matching Products...")
        Me.btnImportSuppliers.UseVisualStyleBackColor = True
        '
        'Panel3
        '
        Me.Panel3.BackColor = System.Drawing.Color.WhiteSmoke
        Me.Panel3.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel3.Controls.Add(Me.chkMatrix)
        Me.Panel3.Controls.Add(Me.Label15)
        Me.Panel3.Controls.Add(Me.Label14)
        Me.Panel3.Controls.Add(Me.Label2)
        Me.Panel3.Controls.Add(Me.radSubgroupOnly)
        Me.Panel3.Controls.Add(Me.radGrpAndSubgroup)
        Me.Panel3.Controls.Add(Me.btnImportGroups)
        Me.Panel3.Location = New System.Drawing.Point(14, 32)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(573, 220)
        Me.Panel3.TabIndex = 22
        '
        'chkMatrix
        '
        Me.chkMatrix.AutoSize = True
        Me.chkMatrix.Location = New System.Drawing.Point(60, 169)
        Me.chkMatrix.Name = "chkMatrix"
        Me.chkMatrix.Size = New System.Drawing.Size(207, 22)
        Me.chkMatrix.TabIndex = 71
        Me.chkMatrix.Text = "Import Sample Price Matrix"
        Me.ToolTip1.SetToolTip(Me.chkMatrix, "Import Sample Matrix under CustCode: ""ABMATRIX""")
        Me.chkMatrix.UseVisualStyleBackColor = True
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label15.ForeColor = System.Drawing.Color.Black
        Me.Label15.Location = New System.Drawing.Point(6, 4)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(546, 38)
        Me.Label15.TabIndex = 70
        Me.Label15.Text = "       Imports Northwind Parts Group and/or Subgroups to respected tables     " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "and assigns to matching P" & _
    "roducts..."
        Me.Label15.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.ForeColor = System.Drawing.Color.DimGray
        Me.Label14.Location = New System.Drawing.Point(221, 123)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(109, 18)
        Me.Label14.TabIndex = 69
        Me.Label14.Text = "(eg:   AC02AG)"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.ForeColor = System.Drawing.Color.DimGray
        Me.Label2.Location = New System.Drawing.Point(221, 80)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(169, 18)
        Me.Label2.TabIndex = 68
        Me.Label2.Text = "(eg:   AC02  /  AC02AG)"
        '
        'radSubgroupOnly
        '
        Me.radSubgroupOnly.AutoSize = True
        Me.radSubgroupOnly.Location = New System.Drawing.Point(60, 121)
        Me.radSubgroupOnly.Name = "radSubgroupOnly"
        Me.radSubgroupOnly.Size = New System.Drawing.Size(183, 22)
        Me.radSubgroupOnly.TabIndex = 67
        Me.radSubgroupOnly.Text = "GrpCode Only (6 Digits)"
        Me.radSubgroupOnly.UseVisualStyleBackColor = True
        '
        'radGrpAndSubgroup
        '
        Me.radGrpAndSubgroup.AutoSize = True
        Me.radGrpAndSubgroup.Checked = True
        Me.radGrpAndSubgroup.Location = New System.Drawing.Point(60, 76)
        Me.radGrpAndSubgroup.Name = "radGrpAndSubgroup"
        Me.radGrpAndSubgroup.Size = New System.Drawing.Size(166, 22)
        Me.radGrpAndSubgroup.TabIndex = 66
        Me.radGrpAndSubgroup.TabStop = True
        Me.radGrpAndSubgroup.Text = "GrpCode && Subgroup"
        Me.radGrpAndSubgroup.UseVisualStyleBackColor = True
        '
        'btnImportGroups
        '
        Me.btnImportGroups.Image = CType(resources.GetObject("btnImportGroups.Image"), System.Drawing.Image)
        Me.btnImportGroups.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnImportGroups.Location = New System.Drawing.Point(336, 160)
        Me.btnImportGroups.Name = "btnImportGroups"
        Me.btnImportGroups.Size = New System.Drawing.Size(154, 43)
        Me.btnImportGroups.TabIndex = 65
        Me.btnImportGroups.Text = "Update Groups"
        Me.btnImportGroups.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.btnImportGroups, "Imports Group and/or Subgroups to respected tables and assgins to matching Produc" & _
        "ts...")
        Me.btnImportGroups.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(610, 7)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(24, 27)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 171
        Me.PictureBox1.TabStop = False
        '
        'DorvaVex
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(639, 673)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.Label7)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.MaximizeBox = False
        Me.Name = "DorvaVex"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "NPSync Reference File"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.pnlTerms.ResumeLayout(False)
        Me.pnlTerms.PerformLayout()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.fraOptions.ResumeLayout(False)
        Me.fraOptions.PerformLayout()
        Me.Panel5.ResumeLayout(False)
        Me.Panel5.PerformLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picFenroRex, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.TabPage4.ResumeLayout(False)
        Me.TabPage4.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.grpAdvance.ResumeLayout(False)
        Me.Panel4.ResumeLayout(False)
        Me.Panel4.PerformLayout()
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
