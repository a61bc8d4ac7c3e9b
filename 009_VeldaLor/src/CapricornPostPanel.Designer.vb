<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CapricornPostPanel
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
        Dim DataGridViewCellStyle13 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle14 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CapricornPostPanel))
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.dateTo = New System.Windows.Forms.DateTimePicker()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.dateFrom = New System.Windows.Forms.DateTimePicker()
        Me.btnSubmit = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtCapCustCode = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.lblTotalLines = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtTotalAmt = New System.Windows.Forms.TextBox()
        Me.dgInv = New System.Windows.Forms.DataGridView()
        Me.Send = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.DueDate = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Invoice = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.MemberNo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CustCode = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CustName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Total = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.JobDescription = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Status = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.UID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.chkUnProcessed = New System.Windows.Forms.CheckBox()
        Me.btnRefresh = New System.Windows.Forms.Button()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.btnStore = New System.Windows.Forms.Button()
        Me.txtWSUrl = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtCapSuppID = New System.Windows.Forms.TextBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        CType(Me.dgInv, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage2.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TabControl1.Location = New System.Drawing.Point(3, 3)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(943, 470)
        Me.TabControl1.TabIndex = 8
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.Color.Gainsboro
        Me.TabPage1.Controls.Add(Me.Label8)
        Me.TabPage1.Controls.Add(Me.dateTo)
        Me.TabPage1.Controls.Add(Me.Label7)
        Me.TabPage1.Controls.Add(Me.dateFrom)
        Me.TabPage1.Controls.Add(Me.btnSubmit)
        Me.TabPage1.Controls.Add(Me.txtCapCustCode)
        Me.TabPage1.Controls.Add(Me.Label5)
        Me.TabPage1.Controls.Add(Me.lblTotalLines)
        Me.TabPage1.Controls.Add(Me.Label3)
        Me.TabPage1.Controls.Add(Me.txtTotalAmt)
        Me.TabPage1.Controls.Add(Me.dgInv)
        Me.TabPage1.Controls.Add(Me.chkUnProcessed)
        Me.TabPage1.Controls.Add(Me.btnRefresh)
        Me.TabPage1.Controls.Add(Me.Label6)
        Me.TabPage1.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TabPage1.Location = New System.Drawing.Point(4, 27)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(935, 439)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "      Send Invoices      "
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(295, 84)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(25, 18)
        Me.Label8.TabIndex = 15
        Me.Label8.Text = "To"
        '
        'dateTo
        '
        Me.dateTo.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dateTo.Location = New System.Drawing.Point(348, 78)
        Me.dateTo.Name = "dateTo"
        Me.dateTo.Size = New System.Drawing.Size(127, 26)
        Me.dateTo.TabIndex = 14
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(295, 56)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(48, 18)
        Me.Label7.TabIndex = 13
        Me.Label7.Text = "From"
        '
        'dateFrom
        '
        Me.dateFrom.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dateFrom.Location = New System.Drawing.Point(348, 50)
        Me.dateFrom.Name = "dateFrom"
        Me.dateFrom.Size = New System.Drawing.Size(127, 26)
        Me.dateFrom.TabIndex = 12
        Me.dateFrom.Value = New Date(2019, 12, 9, 0, 0, 0, 0)
        '
        'btnSubmit
        '
        Me.btnSubmit.Image = CType(resources.GetObject("btnSubmit.Image"), System.Drawing.Image)
        Me.btnSubmit.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSubmit.Location = New System.Drawing.Point(816, 50)
        Me.btnSubmit.Name = "btnSubmit"
        Me.btnSubmit.Size = New System.Drawing.Size(113, 43)
        Me.btnSubmit.TabIndex = 11
        Me.btnSubmit.Text = "Submit "
        Me.btnSubmit.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnSubmit.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(8, 53)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(157, 18)
        Me.Label6.TabIndex = 9
        Me.Label6.Text = "Capricorn CustCode"
        '
        'txtCapCustCode
        '
        Me.txtCapCustCode.Location = New System.Drawing.Point(175, 50)
        Me.txtCapCustCode.Name = "txtCapCustCode"
        Me.txtCapCustCode.Size = New System.Drawing.Size(114, 26)
        Me.txtCapCustCode.TabIndex = 10
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Label5.Location = New System.Drawing.Point(6, 17)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(486, 18)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "Display all invoices for Capricorn Bill To and re-submit to WeldaRen"
        '
        'lblTotalLines
        '
        Me.lblTotalLines.AutoSize = True
        Me.lblTotalLines.Location = New System.Drawing.Point(6, 412)
        Me.lblTotalLines.Name = "lblTotalLines"
        Me.lblTotalLines.Size = New System.Drawing.Size(100, 18)
        Me.lblTotalLines.TabIndex = 7
        Me.lblTotalLines.Text = "...Total Lines"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(661, 412)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(127, 18)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Total $ Amount "
        '
        'txtTotalAmt
        '
        Me.txtTotalAmt.BackColor = System.Drawing.Color.Gainsboro
        Me.txtTotalAmt.Location = New System.Drawing.Point(794, 409)
        Me.txtTotalAmt.Name = "txtTotalAmt"
        Me.txtTotalAmt.ReadOnly = True
        Me.txtTotalAmt.Size = New System.Drawing.Size(130, 26)
        Me.txtTotalAmt.TabIndex = 6
        Me.txtTotalAmt.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'dgInv
        '
        Me.dgInv.AllowUserToAddRows = False
        Me.dgInv.AllowUserToDeleteRows = False
        Me.dgInv.AllowUserToOrderColumns = True
        DataGridViewCellStyle13.BackColor = System.Drawing.Color.WhiteSmoke
        Me.dgInv.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle13
        Me.dgInv.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgInv.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Send, Me.DueDate, Me.Invoice, Me.MemberNo, Me.CustCode, Me.CustName, Me.Total, Me.JobDescription, Me.Status, Me.UID})
        Me.dgInv.Location = New System.Drawing.Point(6, 111)
        Me.dgInv.Name = "dgInv"
        Me.dgInv.RowHeadersWidth = 10
        Me.dgInv.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgInv.Size = New System.Drawing.Size(923, 287)
        Me.dgInv.TabIndex = 0
        '
        'Send
        '
        Me.Send.DataPropertyName = "Send"
        Me.Send.HeaderText = "Send"
        Me.Send.Name = "Send"
        Me.Send.Width = 45
        '
        'DueDate
        '
        Me.DueDate.DataPropertyName = "DueDate"
        Me.DueDate.HeaderText = "Date"
        Me.DueDate.Name = "DueDate"
        Me.DueDate.ReadOnly = True
        Me.DueDate.Width = 90
        '
        'Invoice
        '
        Me.Invoice.DataPropertyName = "ID"
        Me.Invoice.HeaderText = "Invoice"
        Me.Invoice.Name = "Invoice"
        Me.Invoice.ReadOnly = True
        Me.Invoice.Width = 90
        '
        'MemberNo
        '
        Me.MemberNo.DataPropertyName = "IDCode"
        Me.MemberNo.HeaderText = "MemberNo"
        Me.MemberNo.Name = "MemberNo"
        Me.MemberNo.ReadOnly = True
        Me.MemberNo.Width = 90
        '
        'CustCode
        '
        Me.CustCode.DataPropertyName = "CustCode"
        Me.CustCode.HeaderText = "CustCode"
        Me.CustCode.Name = "CustCode"
        Me.CustCode.Width = 90
        '
        'CustName
        '
        Me.CustName.DataPropertyName = "Name"
        Me.CustName.HeaderText = "Customer Name"
        Me.CustName.Name = "CustName"
        Me.CustName.ReadOnly = True
        Me.CustName.Width = 156
        '
        'Total
        '
        Me.Total.DataPropertyName = "Total"
        DataGridViewCellStyle14.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle14.Format = "N2"
        DataGridViewCellStyle14.NullValue = Nothing
        Me.Total.DefaultCellStyle = DataGridViewCellStyle14
        Me.Total.HeaderText = "Total"
        Me.Total.Name = "Total"
        Me.Total.ReadOnly = True
        Me.Total.Width = 80
        '
        'JobDescription
        '
        Me.JobDescription.DataPropertyName = "JobDescription"
        Me.JobDescription.HeaderText = "Cap Auth No"
        Me.JobDescription.Name = "JobDescription"
        Me.JobDescription.ReadOnly = True
        Me.JobDescription.Width = 156
        '
        'Status
        '
        Me.Status.DataPropertyName = "Status"
        Me.Status.HeaderText = "Status"
        Me.Status.Name = "Status"
        Me.Status.ReadOnly = True
        Me.Status.Width = 97
        '
        'UID
        '
        Me.UID.DataPropertyName = "UID"
        Me.UID.HeaderText = "UID"
        Me.UID.Name = "UID"
        Me.UID.Visible = False
        '
        'chkUnProcessed
        '
        Me.chkUnProcessed.AutoSize = True
        Me.chkUnProcessed.Checked = True
        Me.chkUnProcessed.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkUnProcessed.Location = New System.Drawing.Point(503, 61)
        Me.chkUnProcessed.Name = "chkUnProcessed"
        Me.chkUnProcessed.Size = New System.Drawing.Size(164, 22)
        Me.chkUnProcessed.TabIndex = 2
        Me.chkUnProcessed.Text = "Unprocessed Only"
        Me.chkUnProcessed.UseVisualStyleBackColor = True
        '
        'btnRefresh
        '
        Me.btnRefresh.Image = CType(resources.GetObject("btnRefresh.Image"), System.Drawing.Image)
        Me.btnRefresh.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnRefresh.Location = New System.Drawing.Point(697, 50)
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.Size = New System.Drawing.Size(113, 43)
        Me.btnRefresh.TabIndex = 1
        Me.btnRefresh.Text = "Refresh "
        Me.btnRefresh.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnRefresh.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.Color.Gainsboro
        Me.TabPage2.Controls.Add(Me.btnStore)
        Me.TabPage2.Controls.Add(Me.txtWSUrl)
        Me.TabPage2.Controls.Add(Me.Label1)
        Me.TabPage2.Controls.Add(Me.Label2)
        Me.TabPage2.Controls.Add(Me.txtCapSuppID)
        Me.TabPage2.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TabPage2.Location = New System.Drawing.Point(4, 27)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(935, 439)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "         Settings         "
        '
        'btnStore
        '
        Me.btnStore.Location = New System.Drawing.Point(654, 147)
        Me.btnStore.Name = "btnStore"
        Me.btnStore.Size = New System.Drawing.Size(87, 32)
        Me.btnStore.TabIndex = 7
        Me.btnStore.Text = "Store"
        Me.btnStore.UseVisualStyleBackColor = True
        '
        'txtWSUrl
        '
        Me.txtWSUrl.Location = New System.Drawing.Point(184, 70)
        Me.txtWSUrl.Multiline = True
        Me.txtWSUrl.Name = "txtWSUrl"
        Me.txtWSUrl.Size = New System.Drawing.Size(557, 60)
        Me.txtWSUrl.TabIndex = 6
        Me.txtWSUrl.Text = "http://weldaren.anthemsoftware.net/weldarenviaws/weldarenviaws.asmx"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(181, 161)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(163, 18)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Capricorn Supplier ID"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(181, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(147, 18)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Weldaren WebServer"
        '
        'txtCapSuppID
        '
        Me.txtCapSuppID.Location = New System.Drawing.Point(365, 158)
        Me.txtCapSuppID.Name = "txtCapSuppID"
        Me.txtCapSuppID.Size = New System.Drawing.Size(100, 26)
        Me.txtCapSuppID.TabIndex = 4
        Me.txtCapSuppID.Text = "000000"
        '
        'Timer1
        '
        '
        'CapricornPostPanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(120.0!, 120.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.Controls.Add(Me.TabControl1)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.Name = "CapricornPostPanel"
        Me.Size = New System.Drawing.Size(949, 479)
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        CType(Me.dgInv, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents dateTo As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents dateFrom As System.Windows.Forms.DateTimePicker
    Friend WithEvents btnSubmit As System.Windows.Forms.Button
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtCapCustCode As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lblTotalLines As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtTotalAmt As System.Windows.Forms.TextBox
    Friend WithEvents dgInv As System.Windows.Forms.DataGridView
    Friend WithEvents Send As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents DueDate As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Invoice As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents MemberNo As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents CustCode As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents CustName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Total As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents JobDescription As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Status As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents UID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents chkUnProcessed As System.Windows.Forms.CheckBox
    Friend WithEvents btnRefresh As System.Windows.Forms.Button
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents btnStore As System.Windows.Forms.Button
    Friend WithEvents txtWSUrl As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtCapSuppID As System.Windows.Forms.TextBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer

End Class
