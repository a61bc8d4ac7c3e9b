<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Options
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Options))
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.pnlCaption = New System.Windows.Forms.Panel()
        Me.picCaption = New System.Windows.Forms.PictureBox()
        Me.lblCaption = New System.Windows.Forms.Label()
        Me.lblClearCache = New System.Windows.Forms.Label()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.prgStatus = New System.Windows.Forms.ProgressBar()
        Me.PbsPanel1 = New RalreNor.PBSPanel()
        Me.chkPrintingMethod = New System.Windows.Forms.CheckBox()
        Me.lblPeachAppUpdate = New System.Windows.Forms.Label()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.chkShowCPU = New System.Windows.Forms.CheckBox()
        Me.PictureBox5 = New System.Windows.Forms.PictureBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.optWebSvrB = New System.Windows.Forms.RadioButton()
        Me.optWebSvrC = New System.Windows.Forms.RadioButton()
        Me.optWebSvrA = New System.Windows.Forms.RadioButton()
        Me.pnlPrinters = New RalreNor.PBSPanel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.PictureBox4 = New System.Windows.Forms.PictureBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.dgPrinters = New System.Windows.Forms.DataGridView()
        Me.Code = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column2 = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.pnlCaption.SuspendLayout()
        CType(Me.picCaption, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PbsPanel1.SuspendLayout()
        Me.Panel4.SuspendLayout()
        CType(Me.PictureBox5, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlPrinters.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgPrinters, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Timer1
        '
        Me.Timer1.Interval = 1000
        '
        'btnCancel
        '
        Me.btnCancel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCancel.Location = New System.Drawing.Point(405, 478)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(4)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Padding = New System.Windows.Forms.Padding(6)
        Me.btnCancel.Size = New System.Drawing.Size(125, 42)
        Me.btnCancel.TabIndex = 9
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnSave.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSave.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSave.Location = New System.Drawing.Point(538, 478)
        Me.btnSave.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Padding = New System.Windows.Forms.Padding(6)
        Me.btnSave.Size = New System.Drawing.Size(125, 42)
        Me.btnSave.TabIndex = 8
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'pnlCaption
        '
        Me.pnlCaption.BackgroundImage = Global.VeldaLor.My.Resources.Resources.Menu_DarkBlue
        Me.pnlCaption.Controls.Add(Me.picCaption)
        Me.pnlCaption.Controls.Add(Me.lblCaption)
        Me.pnlCaption.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlCaption.Location = New System.Drawing.Point(0, 0)
        Me.pnlCaption.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlCaption.Name = "pnlCaption"
        Me.pnlCaption.Size = New System.Drawing.Size(672, 40)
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
        Me.picCaption.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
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
        Me.lblCaption.Size = New System.Drawing.Size(82, 29)
        Me.lblCaption.TabIndex = 0
        Me.lblCaption.Text = "Settings"
        Me.lblCaption.UseCompatibleTextRendering = True
        '
        'lblClearCache
        '
        Me.lblClearCache.AutoSize = True
        Me.lblClearCache.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblClearCache.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblClearCache.ForeColor = System.Drawing.Color.MidnightBlue
        Me.lblClearCache.Location = New System.Drawing.Point(12, 492)
        Me.lblClearCache.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblClearCache.Name = "lblClearCache"
        Me.lblClearCache.Size = New System.Drawing.Size(134, 24)
        Me.lblClearCache.TabIndex = 15
        Me.lblClearCache.Text = "Clear v12 Cache"
        Me.lblClearCache.UseCompatibleTextRendering = True
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.BackColor = System.Drawing.Color.Yellow
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.Location = New System.Drawing.Point(174, 490)
        Me.lblStatus.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(138, 22)
        Me.lblStatus.TabIndex = 16
        Me.lblStatus.Text = "Clearing Cache..."
        Me.lblStatus.Visible = False
        '
        'prgStatus
        '
        Me.prgStatus.Location = New System.Drawing.Point(174, 517)
        Me.prgStatus.Name = "prgStatus"
        Me.prgStatus.Size = New System.Drawing.Size(169, 23)
        Me.prgStatus.TabIndex = 17
        Me.prgStatus.Visible = False
        '
        'PbsPanel1
        '
        Me.PbsPanel1.BorderColor = System.Drawing.Color.Silver
        Me.PbsPanel1.BorderColorBottom = System.Drawing.Color.Silver
        Me.PbsPanel1.BorderColorLeft = System.Drawing.Color.Silver
        Me.PbsPanel1.BorderColorRight = System.Drawing.Color.Silver
        Me.PbsPanel1.BorderColorTop = System.Drawing.Color.Silver
        Me.PbsPanel1.Controls.Add(Me.chkPrintingMethod)
        Me.PbsPanel1.Controls.Add(Me.lblPeachAppUpdate)
        Me.PbsPanel1.Controls.Add(Me.Panel3)
        Me.PbsPanel1.Controls.Add(Me.Panel2)
        Me.PbsPanel1.Location = New System.Drawing.Point(10, 43)
        Me.PbsPanel1.Margin = New System.Windows.Forms.Padding(4)
        Me.PbsPanel1.Name = "PbsPanel1"
        Me.PbsPanel1.Size = New System.Drawing.Size(653, 100)
        Me.PbsPanel1.TabIndex = 11
        '
        'chkPrintingMethod
        '
        Me.chkPrintingMethod.AutoSize = True
        Me.chkPrintingMethod.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.chkPrintingMethod.Location = New System.Drawing.Point(10, 44)
        Me.chkPrintingMethod.Name = "chkPrintingMethod"
        Me.chkPrintingMethod.Size = New System.Drawing.Size(176, 22)
        Me.chkPrintingMethod.TabIndex = 71
        Me.chkPrintingMethod.Text = "Use Image for Printing"
        Me.chkPrintingMethod.UseVisualStyleBackColor = True
        '
        'lblPeachAppUpdate
        '
        Me.lblPeachAppUpdate.AutoSize = True
        Me.lblPeachAppUpdate.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblPeachAppUpdate.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPeachAppUpdate.ForeColor = System.Drawing.Color.MidnightBlue
        Me.lblPeachAppUpdate.Location = New System.Drawing.Point(401, 44)
        Me.lblPeachAppUpdate.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPeachAppUpdate.Name = "lblPeachAppUpdate"
        Me.lblPeachAppUpdate.Size = New System.Drawing.Size(226, 24)
        Me.lblPeachAppUpdate.TabIndex = 19
        Me.lblPeachAppUpdate.Text = "Download PeachApp Update"
        Me.lblPeachAppUpdate.UseCompatibleTextRendering = True
        '
        'Panel3
        '
        Me.Panel3.BackColor = System.Drawing.Color.Silver
        Me.Panel3.Location = New System.Drawing.Point(384, 42)
        Me.Panel3.Margin = New System.Windows.Forms.Padding(2)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(1, 46)
        Me.Panel3.TabIndex = 18
        '
        'Panel2
        '
        Me.Panel2.BackgroundImage = Global.VeldaLor.My.Resources.Resources.Blue_Gradient_Button
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel2.Location = New System.Drawing.Point(0, 0)
        Me.Panel2.Margin = New System.Windows.Forms.Padding(4)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(653, 32)
        Me.Panel2.TabIndex = 11
        '
        'Panel4
        '
        Me.Panel4.Controls.Add(Me.chkShowCPU)
        Me.Panel4.Controls.Add(Me.PictureBox5)
        Me.Panel4.Controls.Add(Me.Label4)
        Me.Panel4.Controls.Add(Me.optWebSvrB)
        Me.Panel4.Controls.Add(Me.optWebSvrC)
        Me.Panel4.Controls.Add(Me.optWebSvrA)
        Me.Panel4.Location = New System.Drawing.Point(588, 39)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(39, 73)
        Me.Panel4.TabIndex = 21
        Me.Panel4.Visible = False
        '
        'chkShowCPU
        '
        Me.chkShowCPU.AutoSize = True
        Me.chkShowCPU.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkShowCPU.Location = New System.Drawing.Point(174, 76)
        Me.chkShowCPU.Margin = New System.Windows.Forms.Padding(4)
        Me.chkShowCPU.Name = "chkShowCPU"
        Me.chkShowCPU.Size = New System.Drawing.Size(142, 22)
        Me.chkShowCPU.TabIndex = 17
        Me.chkShowCPU.Text = "Show CPU Stats"
        Me.chkShowCPU.UseVisualStyleBackColor = True
        Me.chkShowCPU.Visible = False
        '
        'PictureBox5
        '
        Me.PictureBox5.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox5.Image = CType(resources.GetObject("PictureBox5.Image"), System.Drawing.Image)
        Me.PictureBox5.InitialImage = CType(resources.GetObject("PictureBox5.InitialImage"), System.Drawing.Image)
        Me.PictureBox5.Location = New System.Drawing.Point(4, 74)
        Me.PictureBox5.Margin = New System.Windows.Forms.Padding(4)
        Me.PictureBox5.Name = "PictureBox5"
        Me.PictureBox5.Size = New System.Drawing.Size(30, 30)
        Me.PictureBox5.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox5.TabIndex = 11
        Me.PictureBox5.TabStop = False
        Me.PictureBox5.Visible = False
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.Color.Red
        Me.Label4.Location = New System.Drawing.Point(11, 78)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(144, 20)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "Peach V12 Server"
        Me.Label4.Visible = False
        '
        'optWebSvrB
        '
        Me.optWebSvrB.AutoSize = True
        Me.optWebSvrB.Cursor = System.Windows.Forms.Cursors.Hand
        Me.optWebSvrB.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optWebSvrB.ForeColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(53, Byte), Integer), CType(CType(53, Byte), Integer))
        Me.optWebSvrB.Location = New System.Drawing.Point(4, 28)
        Me.optWebSvrB.Margin = New System.Windows.Forms.Padding(4)
        Me.optWebSvrB.Name = "optWebSvrB"
        Me.optWebSvrB.Size = New System.Drawing.Size(231, 24)
        Me.optWebSvrB.TabIndex = 1
        Me.optWebSvrB.Text = "Secondary Web Server (B)"
        Me.optWebSvrB.UseVisualStyleBackColor = True
        '
        'optWebSvrC
        '
        Me.optWebSvrC.AutoSize = True
        Me.optWebSvrC.Cursor = System.Windows.Forms.Cursors.Hand
        Me.optWebSvrC.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optWebSvrC.ForeColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(53, Byte), Integer), CType(CType(53, Byte), Integer))
        Me.optWebSvrC.Location = New System.Drawing.Point(4, 50)
        Me.optWebSvrC.Margin = New System.Windows.Forms.Padding(4)
        Me.optWebSvrC.Name = "optWebSvrC"
        Me.optWebSvrC.Size = New System.Drawing.Size(231, 24)
        Me.optWebSvrC.TabIndex = 20
        Me.optWebSvrC.Text = "Secondary Web Server (C)"
        Me.optWebSvrC.UseVisualStyleBackColor = True
        '
        'optWebSvrA
        '
        Me.optWebSvrA.AutoSize = True
        Me.optWebSvrA.Checked = True
        Me.optWebSvrA.Cursor = System.Windows.Forms.Cursors.Hand
        Me.optWebSvrA.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optWebSvrA.ForeColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(53, Byte), Integer), CType(CType(53, Byte), Integer))
        Me.optWebSvrA.Location = New System.Drawing.Point(4, 4)
        Me.optWebSvrA.Margin = New System.Windows.Forms.Padding(4)
        Me.optWebSvrA.Name = "optWebSvrA"
        Me.optWebSvrA.Size = New System.Drawing.Size(181, 24)
        Me.optWebSvrA.TabIndex = 0
        Me.optWebSvrA.TabStop = True
        Me.optWebSvrA.Text = "Primary Web Server"
        Me.optWebSvrA.UseVisualStyleBackColor = True
        '
        'pnlPrinters
        '
        Me.pnlPrinters.BorderColor = System.Drawing.Color.Empty
        Me.pnlPrinters.BorderColorBottom = System.Drawing.Color.White
        Me.pnlPrinters.BorderColorLeft = System.Drawing.Color.Silver
        Me.pnlPrinters.BorderColorRight = System.Drawing.Color.White
        Me.pnlPrinters.BorderColorTop = System.Drawing.Color.Silver
        Me.pnlPrinters.Controls.Add(Me.Panel4)
        Me.pnlPrinters.Controls.Add(Me.Panel1)
        Me.pnlPrinters.Controls.Add(Me.dgPrinters)
        Me.pnlPrinters.Location = New System.Drawing.Point(10, 151)
        Me.pnlPrinters.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlPrinters.Name = "pnlPrinters"
        Me.pnlPrinters.Size = New System.Drawing.Size(652, 319)
        Me.pnlPrinters.TabIndex = 10
        '
        'Panel1
        '
        Me.Panel1.BackgroundImage = Global.VeldaLor.My.Resources.Resources.Blue_Gradient_Button
        Me.Panel1.Controls.Add(Me.PictureBox4)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(4)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(652, 32)
        Me.Panel1.TabIndex = 9
        '
        'PictureBox4
        '
        Me.PictureBox4.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox4.Image = CType(resources.GetObject("PictureBox4.Image"), System.Drawing.Image)
        Me.PictureBox4.InitialImage = CType(resources.GetObject("PictureBox4.InitialImage"), System.Drawing.Image)
        Me.PictureBox4.Location = New System.Drawing.Point(6, 1)
        Me.PictureBox4.Margin = New System.Windows.Forms.Padding(4)
        Me.PictureBox4.Name = "PictureBox4"
        Me.PictureBox4.Size = New System.Drawing.Size(30, 30)
        Me.PictureBox4.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox4.TabIndex = 10
        Me.PictureBox4.TabStop = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Label2.Location = New System.Drawing.Point(45, 6)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(133, 20)
        Me.Label2.TabIndex = 9
        Me.Label2.Text = "Printer Selection"
        '
        'dgPrinters
        '
        Me.dgPrinters.AllowUserToAddRows = False
        Me.dgPrinters.AllowUserToDeleteRows = False
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.WhiteSmoke
        Me.dgPrinters.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle5
        Me.dgPrinters.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgPrinters.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgPrinters.ColumnHeadersVisible = False
        Me.dgPrinters.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Code, Me.Column1, Me.Column2})
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgPrinters.DefaultCellStyle = DataGridViewCellStyle6
        Me.dgPrinters.Location = New System.Drawing.Point(4, 36)
        Me.dgPrinters.Margin = New System.Windows.Forms.Padding(4)
        Me.dgPrinters.MultiSelect = False
        Me.dgPrinters.Name = "dgPrinters"
        Me.dgPrinters.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.dgPrinters.RowHeadersVisible = False
        Me.dgPrinters.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgPrinters.Size = New System.Drawing.Size(645, 279)
        Me.dgPrinters.TabIndex = 1
        '
        'Code
        '
        Me.Code.HeaderText = "Column3"
        Me.Code.Name = "Code"
        Me.Code.Width = 40
        '
        'Column1
        '
        Me.Column1.HeaderText = "Function"
        Me.Column1.Name = "Column1"
        Me.Column1.Width = 148
        '
        'Column2
        '
        Me.Column2.HeaderText = "Printer"
        Me.Column2.Name = "Column2"
        Me.Column2.Width = 310
        '
        'Options
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(120.0!, 120.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.prgStatus)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.lblClearCache)
        Me.Controls.Add(Me.PbsPanel1)
        Me.Controls.Add(Me.pnlPrinters)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.pnlCaption)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "Options"
        Me.Size = New System.Drawing.Size(672, 548)
        Me.pnlCaption.ResumeLayout(False)
        Me.pnlCaption.PerformLayout()
        CType(Me.picCaption, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PbsPanel1.ResumeLayout(False)
        Me.PbsPanel1.PerformLayout()
        Me.Panel4.ResumeLayout(False)
        Me.Panel4.PerformLayout()
        CType(Me.PictureBox5, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlPrinters.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgPrinters, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents pnlCaption As Panel
    Friend WithEvents picCaption As PictureBox
    Friend WithEvents lblCaption As Label
    Friend WithEvents Timer1 As Timer
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnSave As Button
    Friend WithEvents pnlPrinters As RalreNor.PBSPanel
    Friend WithEvents dgPrinters As DataGridView
    Friend WithEvents PbsPanel1 As RalreNor.PBSPanel
    Friend WithEvents optWebSvrB As RadioButton
    Friend WithEvents optWebSvrA As RadioButton
    Friend WithEvents Panel1 As Panel
    Friend WithEvents PictureBox4 As PictureBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Panel2 As Panel
    Friend WithEvents PictureBox5 As PictureBox
    Friend WithEvents Label4 As Label
    Friend WithEvents Code As DataGridViewTextBoxColumn
    Friend WithEvents Column1 As DataGridViewTextBoxColumn
    Friend WithEvents Column2 As DataGridViewComboBoxColumn
    Friend WithEvents lblClearCache As Label
    Friend WithEvents lblStatus As Label
    Friend WithEvents chkShowCPU As CheckBox
    Friend WithEvents lblPeachAppUpdate As Label
    Friend WithEvents Panel3 As Panel
    Friend WithEvents prgStatus As ProgressBar
    Friend WithEvents optWebSvrC As RadioButton
    Friend WithEvents Panel4 As Panel
    Friend WithEvents chkPrintingMethod As CheckBox
End Class
