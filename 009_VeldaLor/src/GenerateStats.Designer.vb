Imports System.ComponentModel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GenerateStats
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
        Dim pnlStatistics As System.Windows.Forms.Panel
        Me.chkRebuildGraphs = New RalreNor.PBSCheckBox()
        Me.chkOrderStatistics = New RalreNor.PBSCheckBox()
        Me.chkSupplierStatistics = New RalreNor.PBSCheckBox()
        Me.chkProductStatistics = New RalreNor.PBSCheckBox()
        Me.txtName = New System.Windows.Forms.Label()
        Me.chkCustomerStatistics = New RalreNor.PBSCheckBox()
        Me.lblPbsDate = New System.Windows.Forms.Label()
        Me.prgOrderStatistics = New System.Windows.Forms.ProgressBar()
        Me.prgProductStatistics = New System.Windows.Forms.ProgressBar()
        Me.prgSupplierStatistics = New System.Windows.Forms.ProgressBar()
        Me.prgCustomerStatistics = New System.Windows.Forms.ProgressBar()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnStart = New System.Windows.Forms.Button()
        Me.pnlCaption = New System.Windows.Forms.Panel()
        Me.picCaption = New System.Windows.Forms.PictureBox()
        Me.lblCaption = New System.Windows.Forms.Label()
        Me.pnlOrders = New System.Windows.Forms.Panel()
        Me.txtSOMonths = New System.Windows.Forms.Label()
        Me.txtBOMonths = New System.Windows.Forms.Label()
        Me.txtCOMonths = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.pnlDuration = New System.Windows.Forms.Panel()
        Me.txtAdmin = New System.Windows.Forms.TextBox()
        Me.lblUnlockDB = New System.Windows.Forms.Label()
        Me.lblFinish = New System.Windows.Forms.Label()
        Me.lblStart = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.lblLastGenerated = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.lblStatus = New System.Windows.Forms.Label()
        pnlStatistics = New System.Windows.Forms.Panel()
        pnlStatistics.SuspendLayout()
        Me.pnlCaption.SuspendLayout()
        CType(Me.picCaption, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlOrders.SuspendLayout()
        Me.pnlDuration.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlStatistics
        '
        pnlStatistics.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        pnlStatistics.Controls.Add(Me.chkRebuildGraphs)
        pnlStatistics.Controls.Add(Me.chkOrderStatistics)
        pnlStatistics.Controls.Add(Me.chkSupplierStatistics)
        pnlStatistics.Controls.Add(Me.chkProductStatistics)
        pnlStatistics.Controls.Add(Me.txtName)
        pnlStatistics.Controls.Add(Me.chkCustomerStatistics)
        pnlStatistics.Controls.Add(Me.lblPbsDate)
        pnlStatistics.Controls.Add(Me.prgOrderStatistics)
        pnlStatistics.Controls.Add(Me.prgProductStatistics)
        pnlStatistics.Controls.Add(Me.prgSupplierStatistics)
        pnlStatistics.Controls.Add(Me.prgCustomerStatistics)
        pnlStatistics.Location = New System.Drawing.Point(14, 38)
        pnlStatistics.Name = "pnlStatistics"
        pnlStatistics.Size = New System.Drawing.Size(510, 212)
        pnlStatistics.TabIndex = 1
        '
        'chkRebuildGraphs
        '
        Me.chkRebuildGraphs._DataField = Nothing
        Me.chkRebuildGraphs._DataValue = False
        Me.chkRebuildGraphs._labelFontName = "Calibri"
        Me.chkRebuildGraphs._labelFontSize = 10.0!
        Me.chkRebuildGraphs._labelForeColor = System.Drawing.Color.Black
        Me.chkRebuildGraphs._labelText = "Rebuild 24 Month's Graphs"
        Me.chkRebuildGraphs.BackColor = System.Drawing.Color.Transparent
        Me.chkRebuildGraphs.Checked = False
        Me.chkRebuildGraphs.DisplayOnly = False
        Me.chkRebuildGraphs.Enabled = False
        Me.chkRebuildGraphs.Location = New System.Drawing.Point(24, 181)
        Me.chkRebuildGraphs.Margin = New System.Windows.Forms.Padding(0)
        Me.chkRebuildGraphs.Name = "chkRebuildGraphs"
        Me.chkRebuildGraphs.Size = New System.Drawing.Size(194, 20)
        Me.chkRebuildGraphs.TabIndex = 79
        '
        'chkOrderStatistics
        '
        Me.chkOrderStatistics._DataField = Nothing
        Me.chkOrderStatistics._DataValue = False
        Me.chkOrderStatistics._labelFontName = "Calibri"
        Me.chkOrderStatistics._labelFontSize = 10.0!
        Me.chkOrderStatistics._labelForeColor = System.Drawing.Color.Black
        Me.chkOrderStatistics._labelText = "Order Statistics"
        Me.chkOrderStatistics.BackColor = System.Drawing.Color.Transparent
        Me.chkOrderStatistics.Checked = False
        Me.chkOrderStatistics.DisplayOnly = False
        Me.chkOrderStatistics.Location = New System.Drawing.Point(24, 150)
        Me.chkOrderStatistics.Margin = New System.Windows.Forms.Padding(0)
        Me.chkOrderStatistics.Name = "chkOrderStatistics"
        Me.chkOrderStatistics.Size = New System.Drawing.Size(194, 20)
        Me.chkOrderStatistics.TabIndex = 78
        '
        'chkSupplierStatistics
        '
        Me.chkSupplierStatistics._DataField = Nothing
        Me.chkSupplierStatistics._DataValue = False
        Me.chkSupplierStatistics._labelFontName = "Calibri"
        Me.chkSupplierStatistics._labelFontSize = 10.0!
        Me.chkSupplierStatistics._labelForeColor = System.Drawing.Color.Black
        Me.chkSupplierStatistics._labelText = "Supplier Statistics"
        Me.chkSupplierStatistics.BackColor = System.Drawing.Color.Transparent
        Me.chkSupplierStatistics.Checked = False
        Me.chkSupplierStatistics.DisplayOnly = False
        Me.chkSupplierStatistics.Location = New System.Drawing.Point(24, 81)
        Me.chkSupplierStatistics.Margin = New System.Windows.Forms.Padding(0)
        Me.chkSupplierStatistics.Name = "chkSupplierStatistics"
        Me.chkSupplierStatistics.Size = New System.Drawing.Size(194, 20)
        Me.chkSupplierStatistics.TabIndex = 77
        '
        'chkProductStatistics
        '
        Me.chkProductStatistics._DataField = Nothing
        Me.chkProductStatistics._DataValue = False
        Me.chkProductStatistics._labelFontName = "Calibri"
        Me.chkProductStatistics._labelFontSize = 10.0!
        Me.chkProductStatistics._labelForeColor = System.Drawing.Color.Black
        Me.chkProductStatistics._labelText = "Product Statistics"
        Me.chkProductStatistics.BackColor = System.Drawing.Color.Transparent
        Me.chkProductStatistics.Checked = False
        Me.chkProductStatistics.DisplayOnly = False
        Me.chkProductStatistics.Location = New System.Drawing.Point(24, 115)
        Me.chkProductStatistics.Margin = New System.Windows.Forms.Padding(0)
        Me.chkProductStatistics.Name = "chkProductStatistics"
        Me.chkProductStatistics.Size = New System.Drawing.Size(194, 20)
        Me.chkProductStatistics.TabIndex = 76
        '
        'txtName
        '
        Me.txtName.BackColor = System.Drawing.Color.White
        Me.txtName.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtName.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtName.Location = New System.Drawing.Point(24, 11)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(341, 22)
        Me.txtName.TabIndex = 75
        Me.txtName.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'chkCustomerStatistics
        '
        Me.chkCustomerStatistics._DataField = Nothing
        Me.chkCustomerStatistics._DataValue = False
        Me.chkCustomerStatistics._labelFontName = "Calibri"
        Me.chkCustomerStatistics._labelFontSize = 10.0!
        Me.chkCustomerStatistics._labelForeColor = System.Drawing.Color.Black
        Me.chkCustomerStatistics._labelText = "Customer Statistics"
        Me.chkCustomerStatistics.BackColor = System.Drawing.Color.Transparent
        Me.chkCustomerStatistics.Checked = False
        Me.chkCustomerStatistics.DisplayOnly = False
        Me.chkCustomerStatistics.Location = New System.Drawing.Point(24, 47)
        Me.chkCustomerStatistics.Margin = New System.Windows.Forms.Padding(0)
        Me.chkCustomerStatistics.Name = "chkCustomerStatistics"
        Me.chkCustomerStatistics.Size = New System.Drawing.Size(194, 20)
        Me.chkCustomerStatistics.TabIndex = 74
        '
        'lblPbsDate
        '
        Me.lblPbsDate.BackColor = System.Drawing.Color.White
        Me.lblPbsDate.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblPbsDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.95!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPbsDate.Location = New System.Drawing.Point(371, 11)
        Me.lblPbsDate.Name = "lblPbsDate"
        Me.lblPbsDate.Size = New System.Drawing.Size(100, 22)
        Me.lblPbsDate.TabIndex = 72
        Me.lblPbsDate.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'prgOrderStatistics
        '
        Me.prgOrderStatistics.Location = New System.Drawing.Point(231, 150)
        Me.prgOrderStatistics.Name = "prgOrderStatistics"
        Me.prgOrderStatistics.Size = New System.Drawing.Size(240, 20)
        Me.prgOrderStatistics.TabIndex = 7
        '
        'prgProductStatistics
        '
        Me.prgProductStatistics.Location = New System.Drawing.Point(231, 115)
        Me.prgProductStatistics.Name = "prgProductStatistics"
        Me.prgProductStatistics.Size = New System.Drawing.Size(240, 20)
        Me.prgProductStatistics.TabIndex = 6
        '
        'prgSupplierStatistics
        '
        Me.prgSupplierStatistics.Location = New System.Drawing.Point(231, 81)
        Me.prgSupplierStatistics.Name = "prgSupplierStatistics"
        Me.prgSupplierStatistics.Size = New System.Drawing.Size(240, 20)
        Me.prgSupplierStatistics.TabIndex = 5
        '
        'prgCustomerStatistics
        '
        Me.prgCustomerStatistics.Location = New System.Drawing.Point(231, 47)
        Me.prgCustomerStatistics.Name = "prgCustomerStatistics"
        Me.prgCustomerStatistics.Size = New System.Drawing.Size(240, 20)
        Me.prgCustomerStatistics.TabIndex = 4
        Me.prgCustomerStatistics.Tag = ""
        '
        'btnCancel
        '
        Me.btnCancel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnCancel.Enabled = False
        Me.btnCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.Image = My.Resources.Resources.delete2_24
        Me.btnCancel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCancel.Location = New System.Drawing.Point(318, 360)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Padding = New System.Windows.Forms.Padding(5)
        Me.btnCancel.Size = New System.Drawing.Size(100, 45)
        Me.btnCancel.TabIndex = 7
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
        Me.btnStart.Location = New System.Drawing.Point(424, 360)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Padding = New System.Windows.Forms.Padding(5)
        Me.btnStart.Size = New System.Drawing.Size(100, 45)
        Me.btnStart.TabIndex = 6
        Me.btnStart.Text = "     Start"
        Me.btnStart.UseVisualStyleBackColor = True
        '
        'pnlCaption
        '
        Me.pnlCaption.BackColor = System.Drawing.Color.FromArgb(CType(CType(52, Byte), Integer), CType(CType(91, Byte), Integer), CType(CType(140, Byte), Integer))
        Me.pnlCaption.Controls.Add(Me.picCaption)
        Me.pnlCaption.Controls.Add(Me.lblCaption)
        Me.pnlCaption.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlCaption.Location = New System.Drawing.Point(0, 0)
        Me.pnlCaption.Name = "pnlCaption"
        Me.pnlCaption.Size = New System.Drawing.Size(540, 32)
        Me.pnlCaption.TabIndex = 0
        '
        'picCaption
        '
        Me.picCaption.BackColor = System.Drawing.Color.Transparent
        Me.picCaption.Image = My.Resources.Resources.objects_transform_24
        Me.picCaption.Location = New System.Drawing.Point(4, 3)
        Me.picCaption.Name = "picCaption"
        Me.picCaption.Size = New System.Drawing.Size(24, 24)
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
        Me.lblCaption.Location = New System.Drawing.Point(35, 6)
        Me.lblCaption.Name = "lblCaption"
        Me.lblCaption.Size = New System.Drawing.Size(146, 20)
        Me.lblCaption.TabIndex = 0
        Me.lblCaption.Text = "Generate Statistics"
        '
        'pnlOrders
        '
        Me.pnlOrders.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlOrders.Controls.Add(Me.txtSOMonths)
        Me.pnlOrders.Controls.Add(Me.txtBOMonths)
        Me.pnlOrders.Controls.Add(Me.txtCOMonths)
        Me.pnlOrders.Controls.Add(Me.Label6)
        Me.pnlOrders.Controls.Add(Me.Label5)
        Me.pnlOrders.Controls.Add(Me.Label3)
        Me.pnlOrders.Controls.Add(Me.Label1)
        Me.pnlOrders.Controls.Add(Me.Label2)
        Me.pnlOrders.Location = New System.Drawing.Point(14, 256)
        Me.pnlOrders.Name = "pnlOrders"
        Me.pnlOrders.Size = New System.Drawing.Size(271, 125)
        Me.pnlOrders.TabIndex = 9
        '
        'txtSOMonths
        '
        Me.txtSOMonths.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtSOMonths.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSOMonths.Location = New System.Drawing.Point(183, 94)
        Me.txtSOMonths.Name = "txtSOMonths"
        Me.txtSOMonths.Size = New System.Drawing.Size(42, 20)
        Me.txtSOMonths.TabIndex = 79
        '
        'txtBOMonths
        '
        Me.txtBOMonths.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtBOMonths.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBOMonths.Location = New System.Drawing.Point(183, 65)
        Me.txtBOMonths.Name = "txtBOMonths"
        Me.txtBOMonths.Size = New System.Drawing.Size(42, 20)
        Me.txtBOMonths.TabIndex = 78
        '
        'txtCOMonths
        '
        Me.txtCOMonths.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtCOMonths.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCOMonths.Location = New System.Drawing.Point(183, 38)
        Me.txtCOMonths.Name = "txtCOMonths"
        Me.txtCOMonths.Size = New System.Drawing.Size(42, 20)
        Me.txtCOMonths.TabIndex = 77
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(21, 97)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(102, 16)
        Me.Label6.TabIndex = 59
        Me.Label6.Text = "Supplier Orders"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(21, 68)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(138, 16)
        Me.Label5.TabIndex = 57
        Me.Label5.Text = "Customer Backorders"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.MidnightBlue
        Me.Label3.Location = New System.Drawing.Point(177, 11)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(51, 16)
        Me.Label3.TabIndex = 53
        Me.Label3.Text = "Months"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(21, 41)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(156, 16)
        Me.Label1.TabIndex = 52
        Me.Label1.Text = "Customer Orders/Quotes"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.MidnightBlue
        Me.Label2.Location = New System.Drawing.Point(21, 11)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(116, 16)
        Me.Label2.TabIndex = 51
        Me.Label2.Text = "Delete Old Orders"
        '
        'pnlDuration
        '
        Me.pnlDuration.Controls.Add(Me.txtAdmin)
        Me.pnlDuration.Controls.Add(Me.lblUnlockDB)
        Me.pnlDuration.Controls.Add(Me.lblFinish)
        Me.pnlDuration.Controls.Add(Me.lblStart)
        Me.pnlDuration.Controls.Add(Me.Label8)
        Me.pnlDuration.Controls.Add(Me.Label7)
        Me.pnlDuration.Location = New System.Drawing.Point(318, 257)
        Me.pnlDuration.Name = "pnlDuration"
        Me.pnlDuration.Size = New System.Drawing.Size(206, 91)
        Me.pnlDuration.TabIndex = 10
        '
        'txtAdmin
        '
        Me.txtAdmin.Location = New System.Drawing.Point(103, 64)
        Me.txtAdmin.Name = "txtAdmin"
        Me.txtAdmin.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtAdmin.Size = New System.Drawing.Size(66, 20)
        Me.txtAdmin.TabIndex = 65
        Me.txtAdmin.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblUnlockDB
        '
        Me.lblUnlockDB.AutoSize = True
        Me.lblUnlockDB.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblUnlockDB.Enabled = False
        Me.lblUnlockDB.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUnlockDB.ForeColor = System.Drawing.Color.MidnightBlue
        Me.lblUnlockDB.Location = New System.Drawing.Point(12, 68)
        Me.lblUnlockDB.Name = "lblUnlockDB"
        Me.lblUnlockDB.Size = New System.Drawing.Size(76, 16)
        Me.lblUnlockDB.TabIndex = 64
        Me.lblUnlockDB.Text = "UnLock DB"
        '
        'lblFinish
        '
        Me.lblFinish.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblFinish.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFinish.Location = New System.Drawing.Point(103, 39)
        Me.lblFinish.Name = "lblFinish"
        Me.lblFinish.Size = New System.Drawing.Size(66, 20)
        Me.lblFinish.TabIndex = 56
        Me.lblFinish.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblStart
        '
        Me.lblStart.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStart.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStart.Location = New System.Drawing.Point(103, 9)
        Me.lblStart.Name = "lblStart"
        Me.lblStart.Size = New System.Drawing.Size(66, 20)
        Me.lblStart.TabIndex = 55
        Me.lblStart.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(12, 39)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(43, 16)
        Me.Label8.TabIndex = 54
        Me.Label8.Text = "Finish"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(12, 9)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(35, 16)
        Me.Label7.TabIndex = 53
        Me.Label7.Text = "Start"
        '
        'Timer1
        '
        '
        'lblLastGenerated
        '
        Me.lblLastGenerated.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblLastGenerated.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLastGenerated.Location = New System.Drawing.Point(123, 392)
        Me.lblLastGenerated.Name = "lblLastGenerated"
        Me.lblLastGenerated.Size = New System.Drawing.Size(162, 20)
        Me.lblLastGenerated.TabIndex = 56
        Me.lblLastGenerated.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(17, 392)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(100, 16)
        Me.Label9.TabIndex = 57
        Me.Label9.Text = "Last Generated"
        '
        'lblStatus
        '
        Me.lblStatus.BackColor = System.Drawing.Color.FromArgb(CType(CType(215, Byte), Integer), CType(CType(228, Byte), Integer), CType(CType(242, Byte), Integer))
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.ForeColor = System.Drawing.Color.Black
        Me.lblStatus.Location = New System.Drawing.Point(0, 422)
        Me.lblStatus.Margin = New System.Windows.Forms.Padding(2)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(540, 18)
        Me.lblStatus.TabIndex = 62
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'GenerateStats
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.BackColor = System.Drawing.Color.Gainsboro
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.lblLastGenerated)
        Me.Controls.Add(Me.pnlDuration)
        Me.Controls.Add(Me.pnlOrders)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnStart)
        Me.Controls.Add(pnlStatistics)
        Me.Controls.Add(Me.pnlCaption)
        Me.Margin = New System.Windows.Forms.Padding(0)
        Me.Name = "GenerateStats"
        Me.Size = New System.Drawing.Size(540, 440)
        pnlStatistics.ResumeLayout(False)
        Me.pnlCaption.ResumeLayout(False)
        Me.pnlCaption.PerformLayout()
        CType(Me.picCaption, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlOrders.ResumeLayout(False)
        Me.pnlOrders.PerformLayout()
        Me.pnlDuration.ResumeLayout(False)
        Me.pnlDuration.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents pnlCaption As System.Windows.Forms.Panel
    Friend WithEvents picCaption As System.Windows.Forms.PictureBox
    Friend WithEvents lblCaption As System.Windows.Forms.Label
    Friend WithEvents prgCustomerStatistics As System.Windows.Forms.ProgressBar
    Friend WithEvents btnStart As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents prgOrderStatistics As System.Windows.Forms.ProgressBar
    Friend WithEvents prgProductStatistics As System.Windows.Forms.ProgressBar
    Friend WithEvents prgSupplierStatistics As System.Windows.Forms.ProgressBar
    Friend WithEvents pnlOrders As System.Windows.Forms.Panel
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents pnlDuration As System.Windows.Forms.Panel
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents lblFinish As System.Windows.Forms.Label
    Friend WithEvents lblStart As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents lblUnlockDB As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents lblPbsDate As System.Windows.Forms.Label
    Friend WithEvents lblLastGenerated As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents chkCustomerStatistics As RalreNor.PBSCheckBox
    Friend WithEvents txtName As System.Windows.Forms.Label
    Friend WithEvents chkOrderStatistics As RalreNor.PBSCheckBox
    Friend WithEvents chkSupplierStatistics As RalreNor.PBSCheckBox
    Friend WithEvents chkProductStatistics As RalreNor.PBSCheckBox
    Friend WithEvents txtSOMonths As System.Windows.Forms.Label
    Friend WithEvents txtBOMonths As System.Windows.Forms.Label
    Friend WithEvents txtCOMonths As System.Windows.Forms.Label
    Friend WithEvents chkRebuildGraphs As RalreNor.PBSCheckBox
    Friend WithEvents txtAdmin As System.Windows.Forms.TextBox

End Class
