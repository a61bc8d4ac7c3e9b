<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WeldaRen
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(WeldaRen))
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.btnStore = New System.Windows.Forms.Button()
        Me.txtCapSuppID = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.lblTest2 = New System.Windows.Forms.Label()
        Me.txtWSUrl = New System.Windows.Forms.TextBox()
        Me.lblCustCode = New System.Windows.Forms.Label()
        Me.picDelete = New System.Windows.Forms.PictureBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.picTick = New System.Windows.Forms.PictureBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lblCntDown = New System.Windows.Forms.Label()
        Me.lblTest = New System.Windows.Forms.Label()
        Me.lblProcess = New System.Windows.Forms.Label()
        Me.lblCustID = New System.Windows.Forms.Label()
        Me.txtResp = New System.Windows.Forms.TextBox()
        Me.lblCustName = New System.Windows.Forms.Label()
        Me.lblAmount = New System.Windows.Forms.Label()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.pnlCntDown = New System.Windows.Forms.Panel()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.lblAltSuppID = New System.Windows.Forms.Label()
        Me.TabPage2.SuspendLayout()
        CType(Me.picDelete, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picTick, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlCntDown.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Timer1
        '
        '
        'btnStore
        '
        Me.btnStore.BackColor = System.Drawing.Color.White
        Me.btnStore.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.btnStore.Location = New System.Drawing.Point(432, 296)
        Me.btnStore.Margin = New System.Windows.Forms.Padding(4)
        Me.btnStore.Name = "btnStore"
        Me.btnStore.Size = New System.Drawing.Size(94, 32)
        Me.btnStore.TabIndex = 4
        Me.btnStore.Text = "Store"
        Me.btnStore.UseVisualStyleBackColor = False
        '
        'txtCapSuppID
        '
        Me.txtCapSuppID.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.txtCapSuppID.ForeColor = System.Drawing.Color.White
        Me.txtCapSuppID.Location = New System.Drawing.Point(228, 141)
        Me.txtCapSuppID.Margin = New System.Windows.Forms.Padding(4)
        Me.txtCapSuppID.Name = "txtCapSuppID"
        Me.txtCapSuppID.Size = New System.Drawing.Size(112, 27)
        Me.txtCapSuppID.TabIndex = 3
        Me.txtCapSuppID.Text = "SUPPLIER_ID"
        Me.txtCapSuppID.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.ForeColor = System.Drawing.Color.White
        Me.Label7.Location = New System.Drawing.Point(9, 145)
        Me.Label7.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(196, 20)
        Me.Label7.TabIndex = 2
        Me.Label7.Text = "Capricorn Supplier ID"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.ForeColor = System.Drawing.Color.White
        Me.Label6.Location = New System.Drawing.Point(8, 22)
        Me.Label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(172, 20)
        Me.Label6.TabIndex = 1
        Me.Label6.Text = "Weldaren WebServer"
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.TabPage2.Controls.Add(Me.lblTest2)
        Me.TabPage2.Controls.Add(Me.btnStore)
        Me.TabPage2.Controls.Add(Me.txtCapSuppID)
        Me.TabPage2.Controls.Add(Me.Label7)
        Me.TabPage2.Controls.Add(Me.Label6)
        Me.TabPage2.Controls.Add(Me.txtWSUrl)
        Me.TabPage2.Location = New System.Drawing.Point(4, 27)
        Me.TabPage2.Margin = New System.Windows.Forms.Padding(4)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(4)
        Me.TabPage2.Size = New System.Drawing.Size(544, 348)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "    Setup   "
        '
        'lblTest2
        '
        Me.lblTest2.AutoSize = True
        Me.lblTest2.BackColor = System.Drawing.Color.Red
        Me.lblTest2.Font = New System.Drawing.Font("Verdana", 10.0!)
        Me.lblTest2.ForeColor = System.Drawing.Color.Black
        Me.lblTest2.Location = New System.Drawing.Point(178, 201)
        Me.lblTest2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTest2.Name = "lblTest2"
        Me.lblTest2.Size = New System.Drawing.Size(205, 20)
        Me.lblTest2.TabIndex = 18
        Me.lblTest2.Text = "*** TEST SYSTEM ***"
        Me.lblTest2.Visible = False
        '
        'txtWSUrl
        '
        Me.txtWSUrl.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.txtWSUrl.ForeColor = System.Drawing.Color.White
        Me.txtWSUrl.Location = New System.Drawing.Point(11, 50)
        Me.txtWSUrl.Margin = New System.Windows.Forms.Padding(4)
        Me.txtWSUrl.Multiline = True
        Me.txtWSUrl.Name = "txtWSUrl"
        Me.txtWSUrl.Size = New System.Drawing.Size(514, 58)
        Me.txtWSUrl.TabIndex = 0
        Me.txtWSUrl.Text = "http://weldaren.example/weldarenviaws/weldarenviaws.asmx"
        '
        'lblCustCode
        '
        Me.lblCustCode.AutoSize = True
        Me.lblCustCode.Font = New System.Drawing.Font("Verdana", 10.0!)
        Me.lblCustCode.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblCustCode.Location = New System.Drawing.Point(136, 59)
        Me.lblCustCode.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCustCode.Name = "lblCustCode"
        Me.lblCustCode.Size = New System.Drawing.Size(141, 20)
        Me.lblCustCode.TabIndex = 3
        Me.lblCustCode.Text = "Customer Code"
        '
        'picDelete
        '
        Me.picDelete.Image = CType(resources.GetObject("picDelete.Image"), System.Drawing.Image)
        Me.picDelete.Location = New System.Drawing.Point(302, 172)
        Me.picDelete.Margin = New System.Windows.Forms.Padding(4)
        Me.picDelete.Name = "picDelete"
        Me.picDelete.Size = New System.Drawing.Size(48, 48)
        Me.picDelete.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picDelete.TabIndex = 11
        Me.picDelete.TabStop = False
        Me.picDelete.Visible = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Verdana", 10.0!)
        Me.Label3.ForeColor = System.Drawing.Color.Gray
        Me.Label3.Location = New System.Drawing.Point(29, 124)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(77, 20)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Cap ID:"
        '
        'picTick
        '
        Me.picTick.Image = CType(resources.GetObject("picTick.Image"), System.Drawing.Image)
        Me.picTick.Location = New System.Drawing.Point(302, 172)
        Me.picTick.Margin = New System.Windows.Forms.Padding(4)
        Me.picTick.Name = "picTick"
        Me.picTick.Size = New System.Drawing.Size(48, 48)
        Me.picTick.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picTick.TabIndex = 10
        Me.picTick.TabStop = False
        Me.picTick.Visible = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Verdana", 10.0!)
        Me.Label2.ForeColor = System.Drawing.Color.Gray
        Me.Label2.Location = New System.Drawing.Point(29, 91)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(67, 20)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Name:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Verdana", 10.0!)
        Me.Label1.ForeColor = System.Drawing.Color.Gray
        Me.Label1.Location = New System.Drawing.Point(29, 59)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(105, 20)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "CustCode: "
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Verdana", 9.0!)
        Me.Label4.ForeColor = System.Drawing.Color.Gray
        Me.Label4.Location = New System.Drawing.Point(9, 4)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(93, 18)
        Me.Label4.TabIndex = 13
        Me.Label4.Text = "Closing in..."
        '
        'lblCntDown
        '
        Me.lblCntDown.AutoSize = True
        Me.lblCntDown.Font = New System.Drawing.Font("Verdana", 18.0!)
        Me.lblCntDown.ForeColor = System.Drawing.Color.Gray
        Me.lblCntDown.Location = New System.Drawing.Point(41, 31)
        Me.lblCntDown.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCntDown.Name = "lblCntDown"
        Me.lblCntDown.Size = New System.Drawing.Size(34, 36)
        Me.lblCntDown.TabIndex = 13
        Me.lblCntDown.Text = "3"
        '
        'lblTest
        '
        Me.lblTest.AutoSize = True
        Me.lblTest.BackColor = System.Drawing.Color.Red
        Me.lblTest.Font = New System.Drawing.Font("Verdana", 10.0!)
        Me.lblTest.ForeColor = System.Drawing.Color.Black
        Me.lblTest.Location = New System.Drawing.Point(318, 4)
        Me.lblTest.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTest.Name = "lblTest"
        Me.lblTest.Size = New System.Drawing.Size(205, 20)
        Me.lblTest.TabIndex = 17
        Me.lblTest.Text = "*** TEST SYSTEM ***"
        Me.lblTest.Visible = False
        '
        'lblProcess
        '
        Me.lblProcess.AutoSize = True
        Me.lblProcess.Font = New System.Drawing.Font("Verdana", 15.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProcess.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblProcess.Location = New System.Drawing.Point(26, 19)
        Me.lblProcess.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblProcess.Name = "lblProcess"
        Me.lblProcess.Size = New System.Drawing.Size(136, 31)
        Me.lblProcess.TabIndex = 13
        Me.lblProcess.Text = "Process..."
        '
        'lblCustID
        '
        Me.lblCustID.AutoSize = True
        Me.lblCustID.Font = New System.Drawing.Font("Verdana", 10.0!)
        Me.lblCustID.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblCustID.Location = New System.Drawing.Point(136, 124)
        Me.lblCustID.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCustID.Name = "lblCustID"
        Me.lblCustID.Size = New System.Drawing.Size(119, 20)
        Me.lblCustID.TabIndex = 4
        Me.lblCustID.Text = "Customer ID"
        '
        'txtResp
        '
        Me.txtResp.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.txtResp.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtResp.Location = New System.Drawing.Point(14, 244)
        Me.txtResp.Margin = New System.Windows.Forms.Padding(4)
        Me.txtResp.Multiline = True
        Me.txtResp.Name = "txtResp"
        Me.txtResp.Size = New System.Drawing.Size(512, 82)
        Me.txtResp.TabIndex = 16
        '
        'lblCustName
        '
        Me.lblCustName.AutoSize = True
        Me.lblCustName.Font = New System.Drawing.Font("Verdana", 10.0!)
        Me.lblCustName.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblCustName.Location = New System.Drawing.Point(136, 91)
        Me.lblCustName.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCustName.Name = "lblCustName"
        Me.lblCustName.Size = New System.Drawing.Size(148, 20)
        Me.lblCustName.TabIndex = 2
        Me.lblCustName.Text = "Customer Name"
        '
        'lblAmount
        '
        Me.lblAmount.AutoSize = True
        Me.lblAmount.Font = New System.Drawing.Font("Verdana", 10.0!)
        Me.lblAmount.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblAmount.Location = New System.Drawing.Point(136, 156)
        Me.lblAmount.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblAmount.Name = "lblAmount"
        Me.lblAmount.Size = New System.Drawing.Size(87, 20)
        Me.lblAmount.TabIndex = 15
        Me.lblAmount.Text = "$ 999.99"
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Font = New System.Drawing.Font("Verdana", 20.0!)
        Me.lblStatus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblStatus.Location = New System.Drawing.Point(84, 188)
        Me.lblStatus.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(78, 41)
        Me.lblStatus.TabIndex = 5
        Me.lblStatus.Text = "....."
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Verdana", 10.0!)
        Me.Label5.ForeColor = System.Drawing.Color.Gray
        Me.Label5.Location = New System.Drawing.Point(29, 156)
        Me.Label5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(85, 20)
        Me.Label5.TabIndex = 14
        Me.Label5.Text = "Amount:"
        '
        'btnCancel
        '
        Me.btnCancel.Enabled = False
        Me.btnCancel.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.Location = New System.Drawing.Point(422, 198)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(4)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(94, 35)
        Me.btnCancel.TabIndex = 0
        Me.btnCancel.Text = "Close" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(370, 19)
        Me.PictureBox1.Margin = New System.Windows.Forms.Padding(4)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(130, 44)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox1.TabIndex = 6
        Me.PictureBox1.TabStop = False
        '
        'pnlCntDown
        '
        Me.pnlCntDown.Controls.Add(Me.Label4)
        Me.pnlCntDown.Controls.Add(Me.lblCntDown)
        Me.pnlCntDown.Location = New System.Drawing.Point(410, 116)
        Me.pnlCntDown.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlCntDown.Name = "pnlCntDown"
        Me.pnlCntDown.Size = New System.Drawing.Size(116, 70)
        Me.pnlCntDown.TabIndex = 12
        Me.pnlCntDown.Visible = False
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl1.Font = New System.Drawing.Font("Verdana", 9.75!)
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Margin = New System.Windows.Forms.Padding(4)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(552, 379)
        Me.TabControl1.TabIndex = 20
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.TabPage1.Controls.Add(Me.lblAltSuppID)
        Me.TabPage1.Controls.Add(Me.lblTest)
        Me.TabPage1.Controls.Add(Me.lblProcess)
        Me.TabPage1.Controls.Add(Me.lblCustID)
        Me.TabPage1.Controls.Add(Me.txtResp)
        Me.TabPage1.Controls.Add(Me.lblCustName)
        Me.TabPage1.Controls.Add(Me.lblAmount)
        Me.TabPage1.Controls.Add(Me.lblStatus)
        Me.TabPage1.Controls.Add(Me.Label5)
        Me.TabPage1.Controls.Add(Me.btnCancel)
        Me.TabPage1.Controls.Add(Me.PictureBox1)
        Me.TabPage1.Controls.Add(Me.pnlCntDown)
        Me.TabPage1.Controls.Add(Me.lblCustCode)
        Me.TabPage1.Controls.Add(Me.picDelete)
        Me.TabPage1.Controls.Add(Me.Label3)
        Me.TabPage1.Controls.Add(Me.picTick)
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 27)
        Me.TabPage1.Margin = New System.Windows.Forms.Padding(4)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(4)
        Me.TabPage1.Size = New System.Drawing.Size(544, 348)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "    Connect    "
        '
        'lblAltSuppID
        '
        Me.lblAltSuppID.AutoSize = True
        Me.lblAltSuppID.Font = New System.Drawing.Font("Verdana", 10.0!)
        Me.lblAltSuppID.ForeColor = System.Drawing.Color.Gray
        Me.lblAltSuppID.Location = New System.Drawing.Point(374, 68)
        Me.lblAltSuppID.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblAltSuppID.Name = "lblAltSuppID"
        Me.lblAltSuppID.Size = New System.Drawing.Size(116, 20)
        Me.lblAltSuppID.TabIndex = 18
        Me.lblAltSuppID.Text = "ID: XXXXXX"
        '
        'WeldaRen
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(120.0!, 120.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.Controls.Add(Me.TabControl1)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "WeldaRen"
        Me.Size = New System.Drawing.Size(552, 379)
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        CType(Me.picDelete, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picTick, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlCntDown.ResumeLayout(False)
        Me.pnlCntDown.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents btnStore As System.Windows.Forms.Button
    Friend WithEvents txtCapSuppID As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents txtWSUrl As System.Windows.Forms.TextBox
    Friend WithEvents lblCustCode As System.Windows.Forms.Label
    Friend WithEvents picDelete As System.Windows.Forms.PictureBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents picTick As System.Windows.Forms.PictureBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents lblCntDown As System.Windows.Forms.Label
    Friend WithEvents lblProcess As System.Windows.Forms.Label
    Friend WithEvents lblCustID As System.Windows.Forms.Label
    Friend WithEvents txtResp As System.Windows.Forms.TextBox
    Friend WithEvents lblCustName As System.Windows.Forms.Label
    Friend WithEvents lblAmount As System.Windows.Forms.Label
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents pnlCntDown As System.Windows.Forms.Panel
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents lblTest2 As System.Windows.Forms.Label
    Friend WithEvents lblTest As System.Windows.Forms.Label
    Friend WithEvents lblAltSuppID As System.Windows.Forms.Label

End Class
