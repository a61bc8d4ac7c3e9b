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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.lblCaption = New System.Windows.Forms.Label()
        Me.lblSetup = New System.Windows.Forms.Label()
        Me.lblSettings = New System.Windows.Forms.Label()
        Me.lblLayout = New System.Windows.Forms.Label()
        Me.lblOptions = New System.Windows.Forms.Label()
        Me.pnlCounters = New System.Windows.Forms.Panel()
        Me.btnFocus = New System.Windows.Forms.Button()
        Me.lblCounters = New System.Windows.Forms.Label()
        Me.chkEdit = New System.Windows.Forms.CheckBox()
        Me.picCaption = New System.Windows.Forms.PictureBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnStart = New System.Windows.Forms.Button()
        Me.pnlOptions = New System.Windows.Forms.Panel()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.pnlLayout = New System.Windows.Forms.Panel()
        Me.optValue = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.pnlSettings = New System.Windows.Forms.Panel()
        Me.optDescription = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.pnlSetup = New System.Windows.Forms.Panel()
        Me.Category = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.pnlCaption = New System.Windows.Forms.Panel()
        Me.dgOptions = New System.Windows.Forms.DataGridView()
        Me.pnlCounters.SuspendLayout()
        CType(Me.picCaption, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlOptions.SuspendLayout()
        Me.pnlLayout.SuspendLayout()
        Me.pnlSettings.SuspendLayout()
        Me.pnlSetup.SuspendLayout()
        Me.pnlCaption.SuspendLayout()
        CType(Me.dgOptions, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblCaption
        '
        Me.lblCaption.AutoSize = True
        Me.lblCaption.BackColor = System.Drawing.Color.Transparent
        Me.lblCaption.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCaption.ForeColor = System.Drawing.Color.Silver
        Me.lblCaption.Location = New System.Drawing.Point(35, 6)
        Me.lblCaption.Name = "lblCaption"
        Me.lblCaption.Size = New System.Drawing.Size(126, 20)
        Me.lblCaption.TabIndex = 0
        Me.lblCaption.Text = "Setup && Options"
        '
        'lblSetup
        '
        Me.lblSetup.BackColor = System.Drawing.Color.Transparent
        Me.lblSetup.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblSetup.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSetup.ForeColor = System.Drawing.Color.Gainsboro
        Me.lblSetup.Location = New System.Drawing.Point(0, 0)
        Me.lblSetup.Name = "lblSetup"
        Me.lblSetup.Size = New System.Drawing.Size(96, 25)
        Me.lblSetup.TabIndex = 0
        Me.lblSetup.Text = "Business"
        Me.lblSetup.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblSettings
        '
        Me.lblSettings.BackColor = System.Drawing.Color.Transparent
        Me.lblSettings.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblSettings.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSettings.ForeColor = System.Drawing.Color.Gainsboro
        Me.lblSettings.Location = New System.Drawing.Point(0, 0)
        Me.lblSettings.Name = "lblSettings"
        Me.lblSettings.Size = New System.Drawing.Size(96, 25)
        Me.lblSettings.TabIndex = 0
        Me.lblSettings.Text = "Settings"
        Me.lblSettings.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblLayout
        '
        Me.lblLayout.BackColor = System.Drawing.Color.Transparent
        Me.lblLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblLayout.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLayout.ForeColor = System.Drawing.Color.Gainsboro
        Me.lblLayout.Location = New System.Drawing.Point(0, 0)
        Me.lblLayout.Name = "lblLayout"
        Me.lblLayout.Size = New System.Drawing.Size(96, 25)
        Me.lblLayout.TabIndex = 0
        Me.lblLayout.Text = "Layout"
        Me.lblLayout.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblOptions
        '
        Me.lblOptions.BackColor = System.Drawing.Color.Transparent
        Me.lblOptions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblOptions.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOptions.ForeColor = System.Drawing.Color.Gainsboro
        Me.lblOptions.Location = New System.Drawing.Point(0, 0)
        Me.lblOptions.Name = "lblOptions"
        Me.lblOptions.Size = New System.Drawing.Size(96, 25)
        Me.lblOptions.TabIndex = 0
        Me.lblOptions.Text = "Options"
        Me.lblOptions.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlCounters
        '
        Me.pnlCounters.BackgroundImage = My.Resources.Resources.Black_Grid_Header
        Me.pnlCounters.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlCounters.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlCounters.Controls.Add(Me.btnFocus)
        Me.pnlCounters.Controls.Add(Me.lblCounters)
        Me.pnlCounters.Location = New System.Drawing.Point(410, 46)
        Me.pnlCounters.Name = "pnlCounters"
        Me.pnlCounters.Size = New System.Drawing.Size(98, 27)
        Me.pnlCounters.TabIndex = 21
        '
        'btnFocus
        '
        Me.btnFocus.Location = New System.Drawing.Point(103, 0)
        Me.btnFocus.Name = "btnFocus"
        Me.btnFocus.Size = New System.Drawing.Size(21, 23)
        Me.btnFocus.TabIndex = 12
        Me.btnFocus.Text = "."
        Me.btnFocus.UseVisualStyleBackColor = True
        '
        'lblCounters
        '
        Me.lblCounters.BackColor = System.Drawing.Color.Transparent
        Me.lblCounters.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblCounters.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCounters.ForeColor = System.Drawing.Color.Gainsboro
        Me.lblCounters.Location = New System.Drawing.Point(0, 0)
        Me.lblCounters.Name = "lblCounters"
        Me.lblCounters.Size = New System.Drawing.Size(96, 25)
        Me.lblCounters.TabIndex = 0
        Me.lblCounters.Text = "Counters"
        Me.lblCounters.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'chkEdit
        '
        Me.chkEdit.AutoSize = True
        Me.chkEdit.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkEdit.Location = New System.Drawing.Point(14, 403)
        Me.chkEdit.Name = "chkEdit"
        Me.chkEdit.Size = New System.Drawing.Size(95, 20)
        Me.chkEdit.TabIndex = 20
        Me.chkEdit.Text = "Edit Details"
        Me.chkEdit.UseVisualStyleBackColor = True
        '
        'picCaption
        '
        Me.picCaption.BackColor = System.Drawing.Color.Transparent
        Me.picCaption.Image = CType(resources.GetObject("picCaption.Image"), System.Drawing.Image)
        Me.picCaption.Location = New System.Drawing.Point(4, 3)
        Me.picCaption.Name = "picCaption"
        Me.picCaption.Size = New System.Drawing.Size(24, 24)
        Me.picCaption.TabIndex = 1
        Me.picCaption.TabStop = False
        '
        'btnCancel
        '
        Me.btnCancel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnCancel.Enabled = False
        Me.btnCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.Image = My.Resources.Resources.delete2_24
        Me.btnCancel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCancel.Location = New System.Drawing.Point(324, 388)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Padding = New System.Windows.Forms.Padding(5)
        Me.btnCancel.Size = New System.Drawing.Size(100, 45)
        Me.btnCancel.TabIndex = 19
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
        Me.btnStart.Location = New System.Drawing.Point(430, 388)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Padding = New System.Windows.Forms.Padding(5)
        Me.btnStart.Size = New System.Drawing.Size(100, 45)
        Me.btnStart.TabIndex = 18
        Me.btnStart.Text = "         Update"
        Me.btnStart.UseVisualStyleBackColor = True
        '
        'pnlOptions
        '
        Me.pnlOptions.BackgroundImage = My.Resources.Resources.Black_Grid_Header
        Me.pnlOptions.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlOptions.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlOptions.Controls.Add(Me.lblOptions)
        Me.pnlOptions.Location = New System.Drawing.Point(210, 46)
        Me.pnlOptions.Name = "pnlOptions"
        Me.pnlOptions.Size = New System.Drawing.Size(98, 27)
        Me.pnlOptions.TabIndex = 17
        '
        'Timer1
        '
        Me.Timer1.Interval = 1000
        '
        'pnlLayout
        '
        Me.pnlLayout.BackgroundImage = My.Resources.Resources.Black_Grid_Header
        Me.pnlLayout.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlLayout.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlLayout.Controls.Add(Me.lblLayout)
        Me.pnlLayout.Location = New System.Drawing.Point(310, 46)
        Me.pnlLayout.Name = "pnlLayout"
        Me.pnlLayout.Size = New System.Drawing.Size(98, 27)
        Me.pnlLayout.TabIndex = 16
        '
        'optValue
        '
        Me.optValue.Frozen = True
        Me.optValue.HeaderText = "Setting"
        Me.optValue.Name = "optValue"
        Me.optValue.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.optValue.Width = 120
        '
        'pnlSettings
        '
        Me.pnlSettings.BackgroundImage = My.Resources.Resources.Black_Grid_Header
        Me.pnlSettings.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlSettings.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlSettings.Controls.Add(Me.lblSettings)
        Me.pnlSettings.Location = New System.Drawing.Point(110, 46)
        Me.pnlSettings.Name = "pnlSettings"
        Me.pnlSettings.Size = New System.Drawing.Size(98, 27)
        Me.pnlSettings.TabIndex = 15
        '
        'optDescription
        '
        Me.optDescription.DataPropertyName = "Description"
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!)
        Me.optDescription.DefaultCellStyle = DataGridViewCellStyle1
        Me.optDescription.Frozen = True
        Me.optDescription.HeaderText = "Description"
        Me.optDescription.Name = "optDescription"
        Me.optDescription.ReadOnly = True
        Me.optDescription.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.optDescription.Width = 240
        '
        'pnlSetup
        '
        Me.pnlSetup.BackgroundImage = My.Resources.Resources.Blue_Gradient_Button
        Me.pnlSetup.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlSetup.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlSetup.Controls.Add(Me.lblSetup)
        Me.pnlSetup.Location = New System.Drawing.Point(10, 46)
        Me.pnlSetup.Name = "pnlSetup"
        Me.pnlSetup.Size = New System.Drawing.Size(98, 27)
        Me.pnlSetup.TabIndex = 14
        '
        'Category
        '
        Me.Category.DataPropertyName = "Category"
        Me.Category.Frozen = True
        Me.Category.HeaderText = "Category"
        Me.Category.Name = "Category"
        Me.Category.ReadOnly = True
        Me.Category.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.Category.Width = 110
        '
        'pnlCaption
        '
        Me.pnlCaption.BackgroundImage = My.Resources.Resources.Menu_DarkBlue
        Me.pnlCaption.Controls.Add(Me.picCaption)
        Me.pnlCaption.Controls.Add(Me.lblCaption)
        Me.pnlCaption.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlCaption.Location = New System.Drawing.Point(0, 0)
        Me.pnlCaption.Name = "pnlCaption"
        Me.pnlCaption.Size = New System.Drawing.Size(538, 32)
        Me.pnlCaption.TabIndex = 12
        '
        'dgOptions
        '
        Me.dgOptions.AllowUserToAddRows = False
        Me.dgOptions.AllowUserToDeleteRows = False
        Me.dgOptions.AllowUserToResizeColumns = False
        Me.dgOptions.AllowUserToResizeRows = False
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.WhiteSmoke
        Me.dgOptions.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle2
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgOptions.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.dgOptions.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgOptions.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Category, Me.optDescription, Me.optValue})
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgOptions.DefaultCellStyle = DataGridViewCellStyle4
        Me.dgOptions.Location = New System.Drawing.Point(10, 80)
        Me.dgOptions.MultiSelect = False
        Me.dgOptions.Name = "dgOptions"
        Me.dgOptions.RowHeadersWidth = 20
        Me.dgOptions.Size = New System.Drawing.Size(520, 302)
        Me.dgOptions.TabIndex = 13
        '
        'Options
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.pnlCounters)
        Me.Controls.Add(Me.chkEdit)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnStart)
        Me.Controls.Add(Me.pnlOptions)
        Me.Controls.Add(Me.pnlLayout)
        Me.Controls.Add(Me.pnlSettings)
        Me.Controls.Add(Me.pnlSetup)
        Me.Controls.Add(Me.pnlCaption)
        Me.Controls.Add(Me.dgOptions)
        Me.Name = "Options"
        Me.Size = New System.Drawing.Size(538, 438)
        Me.pnlCounters.ResumeLayout(False)
        CType(Me.picCaption, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlOptions.ResumeLayout(False)
        Me.pnlLayout.ResumeLayout(False)
        Me.pnlSettings.ResumeLayout(False)
        Me.pnlSetup.ResumeLayout(False)
        Me.pnlCaption.ResumeLayout(False)
        Me.pnlCaption.PerformLayout()
        CType(Me.dgOptions, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblCaption As System.Windows.Forms.Label
    Friend WithEvents lblSetup As System.Windows.Forms.Label
    Friend WithEvents lblSettings As System.Windows.Forms.Label
    Friend WithEvents lblLayout As System.Windows.Forms.Label
    Friend WithEvents lblOptions As System.Windows.Forms.Label
    Friend WithEvents pnlCounters As System.Windows.Forms.Panel
    Friend WithEvents btnFocus As System.Windows.Forms.Button
    Friend WithEvents lblCounters As System.Windows.Forms.Label
    Friend WithEvents chkEdit As System.Windows.Forms.CheckBox
    Friend WithEvents picCaption As System.Windows.Forms.PictureBox
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnStart As System.Windows.Forms.Button
    Friend WithEvents pnlOptions As System.Windows.Forms.Panel
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents pnlLayout As System.Windows.Forms.Panel
    Friend WithEvents optValue As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents pnlSettings As System.Windows.Forms.Panel
    Friend WithEvents optDescription As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents pnlSetup As System.Windows.Forms.Panel
    Friend WithEvents Category As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents pnlCaption As System.Windows.Forms.Panel
    Friend WithEvents dgOptions As System.Windows.Forms.DataGridView

End Class
