<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ControlPanel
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ControlPanel))
        Me.pnlMain = New System.Windows.Forms.Panel()
        Me.pnlMenu = New System.Windows.Forms.Panel()
        Me.lblDBLcn = New System.Windows.Forms.Label()
        Me.pnlNewPeriod = New System.Windows.Forms.Panel()
        Me.picNewPeriod = New System.Windows.Forms.PictureBox()
        Me.lblNewPeriod = New System.Windows.Forms.Label()
        Me.pnlOptions = New System.Windows.Forms.Panel()
        Me.picOptions = New System.Windows.Forms.PictureBox()
        Me.lblOptions = New System.Windows.Forms.Label()
        Me.pnlOptimiseDB = New System.Windows.Forms.Panel()
        Me.picOptimiseDB = New System.Windows.Forms.PictureBox()
        Me.lblOptimiseDB = New System.Windows.Forms.Label()
        Me.pnlGenStats = New System.Windows.Forms.Panel()
        Me.picGenStats = New System.Windows.Forms.PictureBox()
        Me.lblGenStats = New System.Windows.Forms.Label()
        Me.pnlMenu.SuspendLayout()
        Me.pnlNewPeriod.SuspendLayout()
        CType(Me.picNewPeriod, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlOptions.SuspendLayout()
        CType(Me.picOptions, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlOptimiseDB.SuspendLayout()
        CType(Me.picOptimiseDB, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlGenStats.SuspendLayout()
        CType(Me.picGenStats, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlMain
        '
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMain.Location = New System.Drawing.Point(122, 0)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(578, 503)
        Me.pnlMain.TabIndex = 3
        '
        'pnlMenu
        '
        Me.pnlMenu.BackgroundImage = My.Resources.Resources.Menu_DarkBlue
        Me.pnlMenu.Controls.Add(Me.lblDBLcn)
        Me.pnlMenu.Controls.Add(Me.pnlNewPeriod)
        Me.pnlMenu.Controls.Add(Me.pnlOptions)
        Me.pnlMenu.Controls.Add(Me.pnlOptimiseDB)
        Me.pnlMenu.Controls.Add(Me.pnlGenStats)
        Me.pnlMenu.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlMenu.Location = New System.Drawing.Point(0, 0)
        Me.pnlMenu.Name = "pnlMenu"
        Me.pnlMenu.Size = New System.Drawing.Size(122, 503)
        Me.pnlMenu.TabIndex = 2
        '
        'lblDBLcn
        '
        Me.lblDBLcn.BackColor = System.Drawing.Color.Transparent
        Me.lblDBLcn.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDBLcn.ForeColor = System.Drawing.Color.Gray
        Me.lblDBLcn.Location = New System.Drawing.Point(6, 455)
        Me.lblDBLcn.Name = "lblDBLcn"
        Me.lblDBLcn.Size = New System.Drawing.Size(110, 22)
        Me.lblDBLcn.TabIndex = 6
        Me.lblDBLcn.Text = "C:\Pbsvb"
        Me.lblDBLcn.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlNewPeriod
        '
        Me.pnlNewPeriod.BackColor = System.Drawing.Color.Transparent
        Me.pnlNewPeriod.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlNewPeriod.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlNewPeriod.Controls.Add(Me.picNewPeriod)
        Me.pnlNewPeriod.Controls.Add(Me.lblNewPeriod)
        Me.pnlNewPeriod.Cursor = System.Windows.Forms.Cursors.Hand
        Me.pnlNewPeriod.Location = New System.Drawing.Point(3, 224)
        Me.pnlNewPeriod.Name = "pnlNewPeriod"
        Me.pnlNewPeriod.Size = New System.Drawing.Size(117, 70)
        Me.pnlNewPeriod.TabIndex = 5
        '
        'picNewPeriod
        '
        Me.picNewPeriod.Image = CType(resources.GetObject("picNewPeriod.Image"), System.Drawing.Image)
        Me.picNewPeriod.InitialImage = CType(resources.GetObject("picNewPeriod.InitialImage"), System.Drawing.Image)
        Me.picNewPeriod.Location = New System.Drawing.Point(38, 6)
        Me.picNewPeriod.Name = "picNewPeriod"
        Me.picNewPeriod.Size = New System.Drawing.Size(32, 32)
        Me.picNewPeriod.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picNewPeriod.TabIndex = 2
        Me.picNewPeriod.TabStop = False
        '
        'lblNewPeriod
        '
        Me.lblNewPeriod.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNewPeriod.ForeColor = System.Drawing.Color.Silver
        Me.lblNewPeriod.Location = New System.Drawing.Point(3, 42)
        Me.lblNewPeriod.Name = "lblNewPeriod"
        Me.lblNewPeriod.Size = New System.Drawing.Size(110, 22)
        Me.lblNewPeriod.TabIndex = 1
        Me.lblNewPeriod.Text = "New Period"
        Me.lblNewPeriod.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'pnlOptions
        '
        Me.pnlOptions.BackColor = System.Drawing.Color.Transparent
        Me.pnlOptions.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlOptions.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlOptions.Controls.Add(Me.picOptions)
        Me.pnlOptions.Controls.Add(Me.lblOptions)
        Me.pnlOptions.Cursor = System.Windows.Forms.Cursors.Hand
        Me.pnlOptions.Location = New System.Drawing.Point(3, 150)
        Me.pnlOptions.Name = "pnlOptions"
        Me.pnlOptions.Size = New System.Drawing.Size(117, 70)
        Me.pnlOptions.TabIndex = 4
        '
        'picOptions
        '
        Me.picOptions.Image = CType(resources.GetObject("picOptions.Image"), System.Drawing.Image)
        Me.picOptions.InitialImage = CType(resources.GetObject("picOptions.InitialImage"), System.Drawing.Image)
        Me.picOptions.Location = New System.Drawing.Point(38, 6)
        Me.picOptions.Name = "picOptions"
        Me.picOptions.Size = New System.Drawing.Size(32, 32)
        Me.picOptions.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picOptions.TabIndex = 2
        Me.picOptions.TabStop = False
        '
        'lblOptions
        '
        Me.lblOptions.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOptions.ForeColor = System.Drawing.Color.Silver
        Me.lblOptions.Location = New System.Drawing.Point(3, 42)
        Me.lblOptions.Name = "lblOptions"
        Me.lblOptions.Size = New System.Drawing.Size(110, 22)
        Me.lblOptions.TabIndex = 1
        Me.lblOptions.Text = "Setup Options"
        Me.lblOptions.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'pnlOptimiseDB
        '
        Me.pnlOptimiseDB.BackColor = System.Drawing.Color.Transparent
        Me.pnlOptimiseDB.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlOptimiseDB.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlOptimiseDB.Controls.Add(Me.picOptimiseDB)
        Me.pnlOptimiseDB.Controls.Add(Me.lblOptimiseDB)
        Me.pnlOptimiseDB.Cursor = System.Windows.Forms.Cursors.Hand
        Me.pnlOptimiseDB.Location = New System.Drawing.Point(3, 76)
        Me.pnlOptimiseDB.Name = "pnlOptimiseDB"
        Me.pnlOptimiseDB.Size = New System.Drawing.Size(117, 70)
        Me.pnlOptimiseDB.TabIndex = 3
        '
        'picOptimiseDB
        '
        Me.picOptimiseDB.Image = My.Resources.Resources.data_refresh_321
        Me.picOptimiseDB.InitialImage = CType(resources.GetObject("picOptimiseDB.InitialImage"), System.Drawing.Image)
        Me.picOptimiseDB.Location = New System.Drawing.Point(38, 6)
        Me.picOptimiseDB.Name = "picOptimiseDB"
        Me.picOptimiseDB.Size = New System.Drawing.Size(32, 32)
        Me.picOptimiseDB.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picOptimiseDB.TabIndex = 2
        Me.picOptimiseDB.TabStop = False
        '
        'lblOptimiseDB
        '
        Me.lblOptimiseDB.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOptimiseDB.ForeColor = System.Drawing.Color.Silver
        Me.lblOptimiseDB.Location = New System.Drawing.Point(3, 42)
        Me.lblOptimiseDB.Name = "lblOptimiseDB"
        Me.lblOptimiseDB.Size = New System.Drawing.Size(110, 22)
        Me.lblOptimiseDB.TabIndex = 1
        Me.lblOptimiseDB.Text = "Optimise DB"
        Me.lblOptimiseDB.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'pnlGenStats
        '
        Me.pnlGenStats.BackColor = System.Drawing.Color.Transparent
        Me.pnlGenStats.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlGenStats.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlGenStats.Controls.Add(Me.picGenStats)
        Me.pnlGenStats.Controls.Add(Me.lblGenStats)
        Me.pnlGenStats.Cursor = System.Windows.Forms.Cursors.Hand
        Me.pnlGenStats.Location = New System.Drawing.Point(2, 2)
        Me.pnlGenStats.Name = "pnlGenStats"
        Me.pnlGenStats.Size = New System.Drawing.Size(117, 70)
        Me.pnlGenStats.TabIndex = 2
        '
        'picGenStats
        '
        Me.picGenStats.Image = My.Resources.Resources.objects_transform_24
        Me.picGenStats.InitialImage = CType(resources.GetObject("picGenStats.InitialImage"), System.Drawing.Image)
        Me.picGenStats.Location = New System.Drawing.Point(38, 6)
        Me.picGenStats.Name = "picGenStats"
        Me.picGenStats.Size = New System.Drawing.Size(32, 32)
        Me.picGenStats.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picGenStats.TabIndex = 2
        Me.picGenStats.TabStop = False
        '
        'lblGenStats
        '
        Me.lblGenStats.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblGenStats.ForeColor = System.Drawing.Color.Silver
        Me.lblGenStats.Location = New System.Drawing.Point(3, 42)
        Me.lblGenStats.Name = "lblGenStats"
        Me.lblGenStats.Size = New System.Drawing.Size(110, 22)
        Me.lblGenStats.TabIndex = 1
        Me.lblGenStats.Text = "Generate Stats"
        Me.lblGenStats.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'ControlPanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.pnlMain)
        Me.Controls.Add(Me.pnlMenu)
        Me.Name = "ControlPanel"
        Me.Size = New System.Drawing.Size(700, 503)
        Me.pnlMenu.ResumeLayout(False)
        Me.pnlNewPeriod.ResumeLayout(False)
        CType(Me.picNewPeriod, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlOptions.ResumeLayout(False)
        CType(Me.picOptions, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlOptimiseDB.ResumeLayout(False)
        CType(Me.picOptimiseDB, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlGenStats.ResumeLayout(False)
        CType(Me.picGenStats, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlMain As System.Windows.Forms.Panel
    Friend WithEvents pnlMenu As System.Windows.Forms.Panel
    Friend WithEvents pnlNewPeriod As System.Windows.Forms.Panel
    Friend WithEvents picNewPeriod As System.Windows.Forms.PictureBox
    Friend WithEvents lblNewPeriod As System.Windows.Forms.Label
    Friend WithEvents pnlOptions As System.Windows.Forms.Panel
    Friend WithEvents picOptions As System.Windows.Forms.PictureBox
    Friend WithEvents lblOptions As System.Windows.Forms.Label
    Friend WithEvents pnlOptimiseDB As System.Windows.Forms.Panel
    Friend WithEvents picOptimiseDB As System.Windows.Forms.PictureBox
    Friend WithEvents lblOptimiseDB As System.Windows.Forms.Label
    Friend WithEvents pnlGenStats As System.Windows.Forms.Panel
    Friend WithEvents picGenStats As System.Windows.Forms.PictureBox
    Friend WithEvents lblGenStats As System.Windows.Forms.Label
    Friend WithEvents lblDBLcn As System.Windows.Forms.Label

End Class
