<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Login
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Login))
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnStopTimer = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.GroupBoxIP = New System.Windows.Forms.GroupBox()
        Me.txtPwdAccess = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtStoreName = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtSuppCode = New System.Windows.Forms.TextBox()
        Me.txtStoreCode = New System.Windows.Forms.TextBox()
        Me.txtMDBLocation = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnConnect = New System.Windows.Forms.Button()
        Me.lblLoading = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtHostIP = New System.Windows.Forms.TextBox()
        Me.lblTimer = New System.Windows.Forms.Label()
        Me.txtDatabase = New System.Windows.Forms.TextBox()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.txtHostPassword = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.pnlMulti = New System.Windows.Forms.Panel()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.cboMultiStore = New System.Windows.Forms.ComboBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.gbServerSettings = New System.Windows.Forms.GroupBox()
        Me.chkSyncProducts = New System.Windows.Forms.CheckBox()
        Me.chkSendSalesData = New System.Windows.Forms.CheckBox()
        Me.txtServerLocation = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtServerIP = New System.Windows.Forms.TextBox()
        Me.txtPwd = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.GroupBoxIP.SuspendLayout()
        Me.pnlMulti.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.gbServerSettings.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnStopTimer
        '
        Me.btnStopTimer.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.btnStopTimer.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnStopTimer.Image = CType(resources.GetObject("btnStopTimer.Image"), System.Drawing.Image)
        Me.btnStopTimer.Location = New System.Drawing.Point(53, 228)
        Me.btnStopTimer.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.btnStopTimer.Name = "btnStopTimer"
        Me.btnStopTimer.Size = New System.Drawing.Size(40, 38)
        Me.btnStopTimer.TabIndex = 28
        Me.btnStopTimer.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.ToolTip1.SetToolTip(Me.btnStopTimer, "Stop Timer...")
        Me.btnStopTimer.UseVisualStyleBackColor = True
        Me.btnStopTimer.Visible = False
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TabControl1.Location = New System.Drawing.Point(0, 85)
        Me.TabControl1.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(576, 358)
        Me.TabControl1.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage1.Controls.Add(Me.GroupBoxIP)
        Me.TabPage1.Controls.Add(Me.txtHostIP)
        Me.TabPage1.Controls.Add(Me.lblTimer)
        Me.TabPage1.Controls.Add(Me.txtDatabase)
        Me.TabPage1.Controls.Add(Me.txtPassword)
        Me.TabPage1.Controls.Add(Me.btnStopTimer)
        Me.TabPage1.Controls.Add(Me.txtHostPassword)
        Me.TabPage1.Controls.Add(Me.Label7)
        Me.TabPage1.Controls.Add(Me.pnlMulti)
        Me.TabPage1.Location = New System.Drawing.Point(4, 27)
        Me.TabPage1.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.TabPage1.Size = New System.Drawing.Size(568, 327)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "         Login         "
        '
        'GroupBoxIP
        '
        Me.GroupBoxIP.Controls.Add(Me.txtPwdAccess)
        Me.GroupBoxIP.Controls.Add(Me.Label8)
        Me.GroupBoxIP.Controls.Add(Me.txtStoreName)
        Me.GroupBoxIP.Controls.Add(Me.Label3)
        Me.GroupBoxIP.Controls.Add(Me.Label1)
        Me.GroupBoxIP.Controls.Add(Me.txtSuppCode)
        Me.GroupBoxIP.Controls.Add(Me.txtStoreCode)
        Me.GroupBoxIP.Controls.Add(Me.txtMDBLocation)
        Me.GroupBoxIP.Controls.Add(Me.Label11)
        Me.GroupBoxIP.Controls.Add(Me.Label2)
        Me.GroupBoxIP.Controls.Add(Me.btnConnect)
        Me.GroupBoxIP.Controls.Add(Me.lblLoading)
        Me.GroupBoxIP.Controls.Add(Me.Label4)
        Me.GroupBoxIP.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBoxIP.Location = New System.Drawing.Point(29, 49)
        Me.GroupBoxIP.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.GroupBoxIP.Name = "GroupBoxIP"
        Me.GroupBoxIP.Padding = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.GroupBoxIP.Size = New System.Drawing.Size(507, 262)
        Me.GroupBoxIP.TabIndex = 1
        Me.GroupBoxIP.TabStop = False
        Me.GroupBoxIP.Text = "Connection"
        '
        'txtPwdAccess
        '
        Me.txtPwdAccess.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.txtPwdAccess.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPwdAccess.Location = New System.Drawing.Point(205, 171)
        Me.txtPwdAccess.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.txtPwdAccess.Name = "txtPwdAccess"
        Me.txtPwdAccess.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPwdAccess.Size = New System.Drawing.Size(131, 27)
        Me.txtPwdAccess.TabIndex = 4
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.Color.Gray
        Me.Label8.Location = New System.Drawing.Point(16, 176)
        Me.Label8.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(89, 20)
        Me.Label8.TabIndex = 36
        Me.Label8.Text = "Password"
        '
        'txtStoreName
        '
        Me.txtStoreName.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.txtStoreName.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtStoreName.Location = New System.Drawing.Point(205, 66)
        Me.txtStoreName.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.txtStoreName.Name = "txtStoreName"
        Me.txtStoreName.Size = New System.Drawing.Size(291, 27)
        Me.txtStoreName.TabIndex = 1
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.Gray
        Me.Label3.Location = New System.Drawing.Point(16, 73)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(111, 20)
        Me.Label3.TabIndex = 34
        Me.Label3.Text = "Store Name"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Arial", 8.25!)
        Me.Label1.Location = New System.Drawing.Point(345, 38)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(58, 16)
        Me.Label1.TabIndex = 33
        Me.Label1.Text = "(6 Digit)"
        '
        'txtSuppCode
        '
        Me.txtSuppCode.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.txtSuppCode.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSuppCode.Location = New System.Drawing.Point(205, 135)
        Me.txtSuppCode.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.txtSuppCode.Name = "txtSuppCode"
        Me.txtSuppCode.Size = New System.Drawing.Size(131, 27)
        Me.txtSuppCode.TabIndex = 3
        '
        'txtStoreCode
        '
        Me.txtStoreCode.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.txtStoreCode.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtStoreCode.Location = New System.Drawing.Point(205, 32)
        Me.txtStoreCode.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.txtStoreCode.MaxLength = 6
        Me.txtStoreCode.Name = "txtStoreCode"
        Me.txtStoreCode.Size = New System.Drawing.Size(131, 27)
        Me.txtStoreCode.TabIndex = 0
        '
        'txtMDBLocation
        '
        Me.txtMDBLocation.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.txtMDBLocation.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMDBLocation.Location = New System.Drawing.Point(205, 101)
        Me.txtMDBLocation.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.txtMDBLocation.Name = "txtMDBLocation"
        Me.txtMDBLocation.Size = New System.Drawing.Size(131, 27)
        Me.txtMDBLocation.TabIndex = 2
        Me.txtMDBLocation.Text = "C:\Pbsvb"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.ForeColor = System.Drawing.Color.Gray
        Me.Label11.Location = New System.Drawing.Point(16, 105)
        Me.Label11.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(166, 20)
        Me.Label11.TabIndex = 14
        Me.Label11.Text = "Database Location"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.Gray
        Me.Label2.Location = New System.Drawing.Point(16, 140)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(127, 20)
        Me.Label2.TabIndex = 27
        Me.Label2.Text = "AB SuppCode"
        '
        'btnConnect
        '
        Me.btnConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnConnect.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnConnect.Image = CType(resources.GetObject("btnConnect.Image"), System.Drawing.Image)
        Me.btnConnect.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnConnect.Location = New System.Drawing.Point(349, 213)
        Me.btnConnect.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(149, 37)
        Me.btnConnect.TabIndex = 5
        Me.btnConnect.Text = "Connect"
        Me.btnConnect.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnConnect.UseVisualStyleBackColor = True
        '
        'lblLoading
        '
        Me.lblLoading.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblLoading.AutoSize = True
        Me.lblLoading.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLoading.ForeColor = System.Drawing.Color.MediumBlue
        Me.lblLoading.Location = New System.Drawing.Point(412, 190)
        Me.lblLoading.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblLoading.Name = "lblLoading"
        Me.lblLoading.Size = New System.Drawing.Size(79, 17)
        Me.lblLoading.TabIndex = 22
        Me.lblLoading.Text = "Loading..."
        Me.lblLoading.Visible = False
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.Color.Gray
        Me.Label4.Location = New System.Drawing.Point(16, 38)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(134, 20)
        Me.Label4.TabIndex = 13
        Me.Label4.Text = "AB Store Code"
        '
        'txtHostIP
        '
        Me.txtHostIP.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.txtHostIP.Enabled = False
        Me.txtHostIP.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtHostIP.Location = New System.Drawing.Point(352, 236)
        Me.txtHostIP.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.txtHostIP.Name = "txtHostIP"
        Me.txtHostIP.PasswordChar = Global.Microsoft.VisualBasic.ChrW(124)
        Me.txtHostIP.Size = New System.Drawing.Size(43, 26)
        Me.txtHostIP.TabIndex = 0
        Me.txtHostIP.Text = "LocalHost"
        Me.txtHostIP.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.txtHostIP.Visible = False
        '
        'lblTimer
        '
        Me.lblTimer.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTimer.AutoSize = True
        Me.lblTimer.Enabled = False
        Me.lblTimer.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTimer.Location = New System.Drawing.Point(101, 172)
        Me.lblTimer.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTimer.Name = "lblTimer"
        Me.lblTimer.Size = New System.Drawing.Size(24, 19)
        Me.lblTimer.TabIndex = 1
        Me.lblTimer.Text = "..."
        '
        'txtDatabase
        '
        Me.txtDatabase.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.txtDatabase.Enabled = False
        Me.txtDatabase.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDatabase.Location = New System.Drawing.Point(300, 233)
        Me.txtDatabase.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.txtDatabase.Name = "txtDatabase"
        Me.txtDatabase.Size = New System.Drawing.Size(43, 26)
        Me.txtDatabase.TabIndex = 2
        Me.txtDatabase.Text = "Pbsref.mdb"
        Me.txtDatabase.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.txtDatabase.Visible = False
        '
        'txtPassword
        '
        Me.txtPassword.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.txtPassword.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPassword.Location = New System.Drawing.Point(193, 229)
        Me.txtPassword.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(37, 26)
        Me.txtPassword.TabIndex = 4
        Me.txtPassword.Text = "ABSync"
        Me.txtPassword.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.txtPassword.Visible = False
        '
        'txtHostPassword
        '
        Me.txtHostPassword.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.txtHostPassword.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtHostPassword.Location = New System.Drawing.Point(240, 229)
        Me.txtHostPassword.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.txtHostPassword.Name = "txtHostPassword"
        Me.txtHostPassword.Size = New System.Drawing.Size(51, 26)
        Me.txtHostPassword.TabIndex = 30
        Me.txtHostPassword.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.txtHostPassword.Visible = False
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(115, 242)
        Me.Label7.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(91, 16)
        Me.Label7.TabIndex = 16
        Me.Label7.Text = "AB Password"
        Me.Label7.Visible = False
        '
        'pnlMulti
        '
        Me.pnlMulti.BackColor = System.Drawing.Color.Yellow
        Me.pnlMulti.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlMulti.Controls.Add(Me.Label9)
        Me.pnlMulti.Controls.Add(Me.cboMultiStore)
        Me.pnlMulti.Location = New System.Drawing.Point(29, 7)
        Me.pnlMulti.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.pnlMulti.Name = "pnlMulti"
        Me.pnlMulti.Size = New System.Drawing.Size(506, 39)
        Me.pnlMulti.TabIndex = 157
        Me.pnlMulti.Visible = False
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.Label9.Location = New System.Drawing.Point(11, 9)
        Me.Label9.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(114, 20)
        Me.Label9.TabIndex = 156
        Me.Label9.Text = "Select Store"
        '
        'cboMultiStore
        '
        Me.cboMultiStore.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboMultiStore.FormattingEnabled = True
        Me.cboMultiStore.Location = New System.Drawing.Point(205, 4)
        Me.cboMultiStore.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.cboMultiStore.Name = "cboMultiStore"
        Me.cboMultiStore.Size = New System.Drawing.Size(253, 26)
        Me.cboMultiStore.TabIndex = 155
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage2.Controls.Add(Me.gbServerSettings)
        Me.TabPage2.Controls.Add(Me.txtPwd)
        Me.TabPage2.Controls.Add(Me.Label10)
        Me.TabPage2.Location = New System.Drawing.Point(4, 27)
        Me.TabPage2.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.TabPage2.Size = New System.Drawing.Size(568, 327)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "       Settings       "
        '
        'gbServerSettings
        '
        Me.gbServerSettings.Controls.Add(Me.chkSyncProducts)
        Me.gbServerSettings.Controls.Add(Me.chkSendSalesData)
        Me.gbServerSettings.Controls.Add(Me.txtServerLocation)
        Me.gbServerSettings.Controls.Add(Me.Label5)
        Me.gbServerSettings.Controls.Add(Me.Label6)
        Me.gbServerSettings.Controls.Add(Me.txtServerIP)
        Me.gbServerSettings.Enabled = False
        Me.gbServerSettings.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gbServerSettings.Location = New System.Drawing.Point(31, 22)
        Me.gbServerSettings.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.gbServerSettings.Name = "gbServerSettings"
        Me.gbServerSettings.Padding = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.gbServerSettings.Size = New System.Drawing.Size(501, 199)
        Me.gbServerSettings.TabIndex = 61
        Me.gbServerSettings.TabStop = False
        Me.gbServerSettings.Text = "Server Settings"
        '
        'chkSyncProducts
        '
        Me.chkSyncProducts.AutoSize = True
        Me.chkSyncProducts.Checked = True
        Me.chkSyncProducts.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSyncProducts.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkSyncProducts.Location = New System.Drawing.Point(217, 118)
        Me.chkSyncProducts.Margin = New System.Windows.Forms.Padding(4, 2, 4, 2)
        Me.chkSyncProducts.Name = "chkSyncProducts"
        Me.chkSyncProducts.Size = New System.Drawing.Size(136, 22)
        Me.chkSyncProducts.TabIndex = 185
        Me.chkSyncProducts.Text = "Sync Products"
        Me.chkSyncProducts.UseVisualStyleBackColor = True
        '
        'chkSendSalesData
        '
        Me.chkSendSalesData.AutoSize = True
        Me.chkSendSalesData.Checked = True
        Me.chkSendSalesData.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSendSalesData.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkSendSalesData.Location = New System.Drawing.Point(217, 145)
        Me.chkSendSalesData.Margin = New System.Windows.Forms.Padding(4, 2, 4, 2)
        Me.chkSendSalesData.Name = "chkSendSalesData"
        Me.chkSendSalesData.Size = New System.Drawing.Size(151, 22)
        Me.chkSendSalesData.TabIndex = 184
        Me.chkSendSalesData.Text = "Send Sales Data"
        Me.chkSendSalesData.UseVisualStyleBackColor = True
        '
        'txtServerLocation
        '
        Me.txtServerLocation.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtServerLocation.Location = New System.Drawing.Point(135, 76)
        Me.txtServerLocation.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.txtServerLocation.Name = "txtServerLocation"
        Me.txtServerLocation.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtServerLocation.Size = New System.Drawing.Size(337, 26)
        Me.txtServerLocation.TabIndex = 36
        Me.txtServerLocation.Text = "C:\BradeZaData"
        Me.txtServerLocation.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(44, 80)
        Me.Label5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(73, 18)
        Me.Label5.TabIndex = 35
        Me.Label5.Text = "Data Lcn"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(44, 43)
        Me.Label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(76, 18)
        Me.Label6.TabIndex = 34
        Me.Label6.Text = "Server IP"
        '
        'txtServerIP
        '
        Me.txtServerIP.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtServerIP.Location = New System.Drawing.Point(135, 39)
        Me.txtServerIP.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.txtServerIP.Name = "txtServerIP"
        Me.txtServerIP.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtServerIP.Size = New System.Drawing.Size(337, 26)
        Me.txtServerIP.TabIndex = 33
        Me.txtServerIP.Text = "syncserver.example"
        Me.txtServerIP.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtPwd
        '
        Me.txtPwd.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPwd.Location = New System.Drawing.Point(431, 242)
        Me.txtPwd.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.txtPwd.Name = "txtPwd"
        Me.txtPwd.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPwd.Size = New System.Drawing.Size(100, 26)
        Me.txtPwd.TabIndex = 60
        Me.txtPwd.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(325, 246)
        Me.Label10.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(80, 18)
        Me.Label10.TabIndex = 59
        Me.Label10.Text = "Password"
        '
        'PictureBox1
        '
        Me.PictureBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(4, 5)
        Me.PictureBox1.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(79, 73)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 154
        Me.PictureBox1.TabStop = False
        '
        'TextBox1
        '
        Me.TextBox1.BackColor = System.Drawing.Color.Navy
        Me.TextBox1.Font = New System.Drawing.Font("Verdana", 15.0!)
        Me.TextBox1.ForeColor = System.Drawing.Color.White
        Me.TextBox1.Location = New System.Drawing.Point(84, 21)
        Me.TextBox1.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.TextBox1.MaxLength = 6
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(489, 38)
        Me.TextBox1.TabIndex = 36
        Me.TextBox1.Text = "PeachPro Sync"
        Me.TextBox1.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Login
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(573, 431)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.TabControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.MaximumSize = New System.Drawing.Size(591, 478)
        Me.MinimumSize = New System.Drawing.Size(591, 478)
        Me.Name = "Login"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Login - ABSync"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.GroupBoxIP.ResumeLayout(False)
        Me.GroupBoxIP.PerformLayout()
        Me.pnlMulti.ResumeLayout(False)
        Me.pnlMulti.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.gbServerSettings.ResumeLayout(False)
        Me.gbServerSettings.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents GroupBoxIP As System.Windows.Forms.GroupBox
    Friend WithEvents txtStoreName As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtSuppCode As System.Windows.Forms.TextBox
    Friend WithEvents txtStoreCode As System.Windows.Forms.TextBox
    Friend WithEvents txtHostPassword As System.Windows.Forms.TextBox
    Friend WithEvents txtMDBLocation As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents btnStopTimer As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtDatabase As System.Windows.Forms.TextBox
    Friend WithEvents lblTimer As System.Windows.Forms.Label
    Friend WithEvents txtHostIP As System.Windows.Forms.TextBox
    Friend WithEvents btnConnect As System.Windows.Forms.Button
    Friend WithEvents lblLoading As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents txtPwd As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents gbServerSettings As System.Windows.Forms.GroupBox
    Friend WithEvents txtServerLocation As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtServerIP As System.Windows.Forms.TextBox
    Friend WithEvents chkSyncProducts As System.Windows.Forms.CheckBox
    Friend WithEvents chkSendSalesData As System.Windows.Forms.CheckBox
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents txtPwdAccess As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents pnlMulti As System.Windows.Forms.Panel
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents cboMultiStore As System.Windows.Forms.ComboBox
End Class
