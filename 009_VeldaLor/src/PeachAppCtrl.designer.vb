Partial Class PeachAppCtrl
    Inherits System.Windows.Forms.UserControl

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PeachAppCtrl))
        Me.pnlPreview = New System.Windows.Forms.Panel()
        Me.pnlMenu = New System.Windows.Forms.Panel()
        Me.pnlNewTabButtons = New System.Windows.Forms.Panel()
        Me.pnlNewFloatingTab = New System.Windows.Forms.Panel()
        Me.lblNewFloatingTab = New RalreNor.PBSLabel()
        Me.pnlNewTab = New System.Windows.Forms.Panel()
        Me.lblNewTab = New RalreNor.PBSLabel()
        Me.imgPBSImport = New System.Windows.Forms.PictureBox()
        Me.imgGLExport = New System.Windows.Forms.PictureBox()
        Me.pnlStatus = New RalreNor.PBSPanel()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lblCPU = New System.Windows.Forms.Label()
        Me.imgCloseApp = New System.Windows.Forms.PictureBox()
        Me.imgControlPanel = New System.Windows.Forms.PictureBox()
        Me.imgXLS = New System.Windows.Forms.PictureBox()
        Me.imgPDF = New System.Windows.Forms.PictureBox()
        Me.pnlToolBar = New System.Windows.Forms.Panel()
        Me.imgSetup = New System.Windows.Forms.PictureBox()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.picTabClose5 = New RalreNor.PBSLabel()
        Me.lblTab5 = New RalreNor.PBSLabel()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.picTabClose4 = New RalreNor.PBSLabel()
        Me.lblTab4 = New RalreNor.PBSLabel()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.picTabClose3 = New RalreNor.PBSLabel()
        Me.lblTab3 = New RalreNor.PBSLabel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.picTabClose2 = New RalreNor.PBSLabel()
        Me.lblTab2 = New RalreNor.PBSLabel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.picTabClose1 = New RalreNor.PBSLabel()
        Me.lblTab1 = New RalreNor.PBSLabel()
        Me.pnlWebPage1 = New System.Windows.Forms.Panel()
        Me.pnlWebPage2 = New System.Windows.Forms.Panel()
        Me.pnlWebPage3 = New System.Windows.Forms.Panel()
        Me.pnlWebPage4 = New System.Windows.Forms.Panel()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.pnlMenu.SuspendLayout()
        Me.pnlNewTabButtons.SuspendLayout()
        Me.pnlNewFloatingTab.SuspendLayout()
        Me.pnlNewTab.SuspendLayout()
        CType(Me.imgPBSImport, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imgGLExport, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlStatus.SuspendLayout()
        CType(Me.imgCloseApp, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imgControlPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imgXLS, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imgPDF, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlToolBar.SuspendLayout()
        CType(Me.imgSetup, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel5.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlPreview
        '
        Me.pnlPreview.BackColor = System.Drawing.Color.DimGray
        Me.pnlPreview.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlPreview.Location = New System.Drawing.Point(0, 39)
        Me.pnlPreview.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlPreview.Name = "pnlPreview"
        Me.pnlPreview.Size = New System.Drawing.Size(1480, 628)
        Me.pnlPreview.TabIndex = 21
        Me.pnlPreview.Visible = False
        '
        'pnlMenu
        '
        Me.pnlMenu.BackColor = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.pnlMenu.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlMenu.Controls.Add(Me.pnlNewTabButtons)
        Me.pnlMenu.Controls.Add(Me.imgPBSImport)
        Me.pnlMenu.Controls.Add(Me.imgGLExport)
        Me.pnlMenu.Controls.Add(Me.pnlStatus)
        Me.pnlMenu.Controls.Add(Me.lblCPU)
        Me.pnlMenu.Controls.Add(Me.imgCloseApp)
        Me.pnlMenu.Controls.Add(Me.imgControlPanel)
        Me.pnlMenu.Controls.Add(Me.imgXLS)
        Me.pnlMenu.Controls.Add(Me.imgPDF)
        Me.pnlMenu.Controls.Add(Me.pnlToolBar)
        Me.pnlMenu.Controls.Add(Me.Panel5)
        Me.pnlMenu.Controls.Add(Me.Panel4)
        Me.pnlMenu.Controls.Add(Me.Panel3)
        Me.pnlMenu.Controls.Add(Me.Panel2)
        Me.pnlMenu.Controls.Add(Me.Panel1)
        Me.pnlMenu.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlMenu.Location = New System.Drawing.Point(0, 0)
        Me.pnlMenu.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlMenu.Name = "pnlMenu"
        Me.pnlMenu.Padding = New System.Windows.Forms.Padding(0, 2, 0, 2)
        Me.pnlMenu.Size = New System.Drawing.Size(1480, 39)
        Me.pnlMenu.TabIndex = 19
        '
        'pnlNewTabButtons
        '
        Me.pnlNewTabButtons.Controls.Add(Me.pnlNewFloatingTab)
        Me.pnlNewTabButtons.Controls.Add(Me.pnlNewTab)
        Me.pnlNewTabButtons.Location = New System.Drawing.Point(473, 4)
        Me.pnlNewTabButtons.Name = "pnlNewTabButtons"
        Me.pnlNewTabButtons.Size = New System.Drawing.Size(102, 34)
        Me.pnlNewTabButtons.TabIndex = 0
        '
        'pnlNewFloatingTab
        '
        Me.pnlNewFloatingTab.BackgroundImage = CType(resources.GetObject("pnlNewFloatingTab.BackgroundImage"), System.Drawing.Image)
        Me.pnlNewFloatingTab.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlNewFloatingTab.Controls.Add(Me.lblNewFloatingTab)
        Me.pnlNewFloatingTab.Location = New System.Drawing.Point(41, 0)
        Me.pnlNewFloatingTab.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlNewFloatingTab.Name = "pnlNewFloatingTab"
        Me.pnlNewFloatingTab.Size = New System.Drawing.Size(33, 33)
        Me.pnlNewFloatingTab.TabIndex = 43
        '
        'lblNewFloatingTab
        '
        Me.lblNewFloatingTab._DataField = Nothing
        Me.lblNewFloatingTab._DataFormat = Nothing
        Me.lblNewFloatingTab._DataTag = Nothing
        Me.lblNewFloatingTab._DataValue = Nothing
        Me.lblNewFloatingTab._DisplayOnly = True
        Me.lblNewFloatingTab._NextControl = Nothing
        Me.lblNewFloatingTab._PreviousControl = Nothing
        Me.lblNewFloatingTab.AutoSize = False
        Me.lblNewFloatingTab.BackColor = System.Drawing.Color.Transparent
        Me.lblNewFloatingTab.BorderColorBottom = System.Drawing.Color.Gray
        Me.lblNewFloatingTab.BorderColorLeft = System.Drawing.Color.Gray
        Me.lblNewFloatingTab.BorderColorRight = System.Drawing.Color.Gray
        Me.lblNewFloatingTab.BorderColorTop = System.Drawing.Color.Silver
        Me.lblNewFloatingTab.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblNewFloatingTab.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblNewFloatingTab.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNewFloatingTab.ForeColor = System.Drawing.Color.Gray
        Me.lblNewFloatingTab.Image = Global.VeldaLor.My.Resources.Resources.element_copy_dim_16
        Me.lblNewFloatingTab.Location = New System.Drawing.Point(0, 0)
        Me.lblNewFloatingTab.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblNewFloatingTab.Name = "lblNewFloatingTab"
        Me.lblNewFloatingTab.Padding = New System.Windows.Forms.Padding(4)
        Me.lblNewFloatingTab.Size = New System.Drawing.Size(33, 33)
        Me.lblNewFloatingTab.TabIndex = 9
        Me.lblNewFloatingTab.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'pnlNewTab
        '
        Me.pnlNewTab.BackgroundImage = CType(resources.GetObject("pnlNewTab.BackgroundImage"), System.Drawing.Image)
        Me.pnlNewTab.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlNewTab.Controls.Add(Me.lblNewTab)
        Me.pnlNewTab.Location = New System.Drawing.Point(0, 0)
        Me.pnlNewTab.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlNewTab.Name = "pnlNewTab"
        Me.pnlNewTab.Size = New System.Drawing.Size(33, 33)
        Me.pnlNewTab.TabIndex = 10
        Me.pnlNewTab.Visible = False
        '
        'lblNewTab
        '
        Me.lblNewTab._DataField = Nothing
        Me.lblNewTab._DataFormat = Nothing
        Me.lblNewTab._DataTag = Nothing
        Me.lblNewTab._DataValue = Nothing
        Me.lblNewTab._DisplayOnly = True
        Me.lblNewTab._NextControl = Nothing
        Me.lblNewTab._PreviousControl = Nothing
        Me.lblNewTab.AutoSize = False
        Me.lblNewTab.BackColor = System.Drawing.Color.Transparent
        Me.lblNewTab.BorderColorBottom = System.Drawing.Color.Gray
        Me.lblNewTab.BorderColorLeft = System.Drawing.Color.Gray
        Me.lblNewTab.BorderColorRight = System.Drawing.Color.Gray
        Me.lblNewTab.BorderColorTop = System.Drawing.Color.Silver
        Me.lblNewTab.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblNewTab.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblNewTab.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNewTab.ForeColor = System.Drawing.Color.Gray
        Me.lblNewTab.Image = Global.VeldaLor.My.Resources.Resources.element_new_16_inactive
        Me.lblNewTab.Location = New System.Drawing.Point(0, 0)
        Me.lblNewTab.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblNewTab.Name = "lblNewTab"
        Me.lblNewTab.Padding = New System.Windows.Forms.Padding(4)
        Me.lblNewTab.Size = New System.Drawing.Size(33, 33)
        Me.lblNewTab.TabIndex = 9
        Me.lblNewTab.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'imgPBSImport
        '
        Me.imgPBSImport.BackColor = System.Drawing.Color.Transparent
        Me.imgPBSImport.Cursor = System.Windows.Forms.Cursors.Hand
        Me.imgPBSImport.Image = Global.VeldaLor.My.Resources.Resources.Light_Blue_Tab
        Me.imgPBSImport.Location = New System.Drawing.Point(1277, 5)
        Me.imgPBSImport.Margin = New System.Windows.Forms.Padding(4)
        Me.imgPBSImport.Name = "imgPBSImport"
        Me.imgPBSImport.Size = New System.Drawing.Size(27, 25)
        Me.imgPBSImport.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.imgPBSImport.TabIndex = 41
        Me.imgPBSImport.TabStop = False
        Me.imgPBSImport.Visible = False
        '
        'imgGLExport
        '
        Me.imgGLExport.BackColor = System.Drawing.Color.Transparent
        Me.imgGLExport.Cursor = System.Windows.Forms.Cursors.Hand
        Me.imgGLExport.Image = Global.VeldaLor.My.Resources.Resources.Light_Blue_Tab
        Me.imgGLExport.Location = New System.Drawing.Point(876, 9)
        Me.imgGLExport.Margin = New System.Windows.Forms.Padding(4)
        Me.imgGLExport.Name = "imgGLExport"
        Me.imgGLExport.Size = New System.Drawing.Size(27, 25)
        Me.imgGLExport.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.imgGLExport.TabIndex = 40
        Me.imgGLExport.TabStop = False
        Me.imgGLExport.Visible = False
        '
        'pnlStatus
        '
        Me.pnlStatus.BackColor = System.Drawing.Color.Transparent
        Me.pnlStatus.BackgroundImage = CType(resources.GetObject("pnlStatus.BackgroundImage"), System.Drawing.Image)
        Me.pnlStatus.BorderColor = System.Drawing.Color.White
        Me.pnlStatus.BorderColorBottom = System.Drawing.Color.Silver
        Me.pnlStatus.BorderColorLeft = System.Drawing.Color.Silver
        Me.pnlStatus.BorderColorRight = System.Drawing.Color.Silver
        Me.pnlStatus.BorderColorTop = System.Drawing.Color.Silver
        Me.pnlStatus.Controls.Add(Me.lblStatus)
        Me.pnlStatus.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlStatus.Location = New System.Drawing.Point(948, 2)
        Me.pnlStatus.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlStatus.Name = "pnlStatus"
        Me.pnlStatus.Size = New System.Drawing.Size(320, 35)
        Me.pnlStatus.TabIndex = 39
        Me.pnlStatus.Visible = False
        '
        'lblStatus
        '
        Me.lblStatus.AutoEllipsis = True
        Me.lblStatus.BackColor = System.Drawing.Color.Transparent
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblStatus.ForeColor = System.Drawing.Color.Gainsboro
        Me.lblStatus.Location = New System.Drawing.Point(0, 0)
        Me.lblStatus.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(320, 35)
        Me.lblStatus.TabIndex = 35
        Me.lblStatus.Text = "Report: 1000 : 10000"
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblCPU
        '
        Me.lblCPU.BackColor = System.Drawing.Color.Transparent
        Me.lblCPU.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblCPU.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblCPU.ForeColor = System.Drawing.Color.Silver
        Me.lblCPU.Location = New System.Drawing.Point(1268, 2)
        Me.lblCPU.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCPU.Name = "lblCPU"
        Me.lblCPU.Size = New System.Drawing.Size(159, 35)
        Me.lblCPU.TabIndex = 38
        Me.lblCPU.Text = "CPU:"
        Me.lblCPU.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'imgCloseApp
        '
        Me.imgCloseApp.BackColor = System.Drawing.Color.Transparent
        Me.imgCloseApp.Cursor = System.Windows.Forms.Cursors.Hand
        Me.imgCloseApp.Image = Global.VeldaLor.My.Resources.Resources.CloseTab
        Me.imgCloseApp.Location = New System.Drawing.Point(796, 6)
        Me.imgCloseApp.Margin = New System.Windows.Forms.Padding(4)
        Me.imgCloseApp.Name = "imgCloseApp"
        Me.imgCloseApp.Size = New System.Drawing.Size(27, 25)
        Me.imgCloseApp.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.imgCloseApp.TabIndex = 37
        Me.imgCloseApp.TabStop = False
        Me.imgCloseApp.Visible = False
        '
        'imgControlPanel
        '
        Me.imgControlPanel.BackColor = System.Drawing.Color.Transparent
        Me.imgControlPanel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.imgControlPanel.Image = Global.VeldaLor.My.Resources.Resources.objects_transform_24
        Me.imgControlPanel.Location = New System.Drawing.Point(840, 7)
        Me.imgControlPanel.Margin = New System.Windows.Forms.Padding(4)
        Me.imgControlPanel.Name = "imgControlPanel"
        Me.imgControlPanel.Size = New System.Drawing.Size(27, 25)
        Me.imgControlPanel.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.imgControlPanel.TabIndex = 36
        Me.imgControlPanel.TabStop = False
        Me.imgControlPanel.Visible = False
        '
        'imgXLS
        '
        Me.imgXLS.BackColor = System.Drawing.Color.Transparent
        Me.imgXLS.Cursor = System.Windows.Forms.Cursors.Hand
        Me.imgXLS.Image = Global.VeldaLor.My.Resources.Resources.excel_icon_24
        Me.imgXLS.Location = New System.Drawing.Point(911, 7)
        Me.imgXLS.Margin = New System.Windows.Forms.Padding(4)
        Me.imgXLS.Name = "imgXLS"
        Me.imgXLS.Size = New System.Drawing.Size(27, 25)
        Me.imgXLS.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.imgXLS.TabIndex = 35
        Me.imgXLS.TabStop = False
        Me.imgXLS.Visible = False
        '
        'imgPDF
        '
        Me.imgPDF.BackColor = System.Drawing.Color.Transparent
        Me.imgPDF.Cursor = System.Windows.Forms.Cursors.Hand
        Me.imgPDF.Image = Global.VeldaLor.My.Resources.Resources.Pdf
        Me.imgPDF.Location = New System.Drawing.Point(945, 7)
        Me.imgPDF.Margin = New System.Windows.Forms.Padding(4)
        Me.imgPDF.Name = "imgPDF"
        Me.imgPDF.Size = New System.Drawing.Size(27, 25)
        Me.imgPDF.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.imgPDF.TabIndex = 34
        Me.imgPDF.TabStop = False
        Me.imgPDF.Visible = False
        '
        'pnlToolBar
        '
        Me.pnlToolBar.BackColor = System.Drawing.Color.Transparent
        Me.pnlToolBar.Controls.Add(Me.imgSetup)
        Me.pnlToolBar.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlToolBar.Location = New System.Drawing.Point(1427, 2)
        Me.pnlToolBar.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlToolBar.Name = "pnlToolBar"
        Me.pnlToolBar.Size = New System.Drawing.Size(53, 35)
        Me.pnlToolBar.TabIndex = 31
        '
        'imgSetup
        '
        Me.imgSetup.BackColor = System.Drawing.Color.Transparent
        Me.imgSetup.Cursor = System.Windows.Forms.Cursors.Hand
        Me.imgSetup.Image = Global.VeldaLor.My.Resources.Resources.gear_32
        Me.imgSetup.Location = New System.Drawing.Point(11, 6)
        Me.imgSetup.Margin = New System.Windows.Forms.Padding(4)
        Me.imgSetup.Name = "imgSetup"
        Me.imgSetup.Size = New System.Drawing.Size(27, 25)
        Me.imgSetup.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.imgSetup.TabIndex = 29
        Me.imgSetup.TabStop = False
        '
        'Panel5
        '
        Me.Panel5.BackgroundImage = Global.VeldaLor.My.Resources.Resources.Blue_Grid_Header
        Me.Panel5.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Panel5.Controls.Add(Me.picTabClose5)
        Me.Panel5.Controls.Add(Me.lblTab5)
        Me.Panel5.Location = New System.Drawing.Point(713, 5)
        Me.Panel5.Margin = New System.Windows.Forms.Padding(4)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.Size = New System.Drawing.Size(75, 33)
        Me.Panel5.TabIndex = 27
        Me.Panel5.Visible = False
        '
        'picTabClose5
        '
        Me.picTabClose5._DataField = Nothing
        Me.picTabClose5._DataFormat = Nothing
        Me.picTabClose5._DataTag = Nothing
        Me.picTabClose5._DataValue = Nothing
        Me.picTabClose5._DisplayOnly = True
        Me.picTabClose5._NextControl = Nothing
        Me.picTabClose5._PreviousControl = Nothing
        Me.picTabClose5.AutoSize = False
        Me.picTabClose5.BackColor = System.Drawing.Color.Transparent
        Me.picTabClose5.BorderColorBottom = System.Drawing.Color.Gray
        Me.picTabClose5.BorderColorLeft = System.Drawing.Color.Transparent
        Me.picTabClose5.BorderColorRight = System.Drawing.Color.Gray
        Me.picTabClose5.BorderColorTop = System.Drawing.Color.Silver
        Me.picTabClose5.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picTabClose5.Dock = System.Windows.Forms.DockStyle.Right
        Me.picTabClose5.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.picTabClose5.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.picTabClose5.Image = Global.VeldaLor.My.Resources.Resources.delete_16
        Me.picTabClose5.Location = New System.Drawing.Point(46, 0)
        Me.picTabClose5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.picTabClose5.Name = "picTabClose5"
        Me.picTabClose5.Padding = New System.Windows.Forms.Padding(4)
        Me.picTabClose5.Size = New System.Drawing.Size(29, 33)
        Me.picTabClose5.TabIndex = 11
        Me.picTabClose5.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblTab5
        '
        Me.lblTab5._DataField = Nothing
        Me.lblTab5._DataFormat = Nothing
        Me.lblTab5._DataTag = Nothing
        Me.lblTab5._DataValue = Nothing
        Me.lblTab5._DisplayOnly = True
        Me.lblTab5._NextControl = Nothing
        Me.lblTab5._PreviousControl = Nothing
        Me.lblTab5.AutoEllipsis = True
        Me.lblTab5.AutoSize = False
        Me.lblTab5.BackColor = System.Drawing.Color.Transparent
        Me.lblTab5.BorderColorBottom = System.Drawing.Color.Gray
        Me.lblTab5.BorderColorLeft = System.Drawing.Color.Gray
        Me.lblTab5.BorderColorRight = System.Drawing.Color.Gray
        Me.lblTab5.BorderColorTop = System.Drawing.Color.Silver
        Me.lblTab5.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTab5.ForeColor = System.Drawing.Color.Gainsboro
        Me.lblTab5.Location = New System.Drawing.Point(0, 0)
        Me.lblTab5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTab5.Name = "lblTab5"
        Me.lblTab5.Padding = New System.Windows.Forms.Padding(4)
        Me.lblTab5.Size = New System.Drawing.Size(62, 33)
        Me.lblTab5.TabIndex = 9
        Me.lblTab5.Text = "PDF Preview"
        Me.lblTab5.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Panel4
        '
        Me.Panel4.BackgroundImage = CType(resources.GetObject("Panel4.BackgroundImage"), System.Drawing.Image)
        Me.Panel4.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Panel4.Controls.Add(Me.picTabClose4)
        Me.Panel4.Controls.Add(Me.lblTab4)
        Me.Panel4.Location = New System.Drawing.Point(417, 5)
        Me.Panel4.Margin = New System.Windows.Forms.Padding(4)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(49, 33)
        Me.Panel4.TabIndex = 3
        Me.Panel4.Visible = False
        '
        'picTabClose4
        '
        Me.picTabClose4._DataField = Nothing
        Me.picTabClose4._DataFormat = Nothing
        Me.picTabClose4._DataTag = Nothing
        Me.picTabClose4._DataValue = Nothing
        Me.picTabClose4._DisplayOnly = True
        Me.picTabClose4._NextControl = Nothing
        Me.picTabClose4._PreviousControl = Nothing
        Me.picTabClose4.AutoSize = False
        Me.picTabClose4.BackColor = System.Drawing.Color.Transparent
        Me.picTabClose4.BorderColorBottom = System.Drawing.Color.Gray
        Me.picTabClose4.BorderColorLeft = System.Drawing.Color.Transparent
        Me.picTabClose4.BorderColorRight = System.Drawing.Color.Gray
        Me.picTabClose4.BorderColorTop = System.Drawing.Color.Silver
        Me.picTabClose4.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picTabClose4.Dock = System.Windows.Forms.DockStyle.Right
        Me.picTabClose4.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.picTabClose4.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.picTabClose4.Image = CType(resources.GetObject("picTabClose4.Image"), System.Drawing.Image)
        Me.picTabClose4.Location = New System.Drawing.Point(20, 0)
        Me.picTabClose4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.picTabClose4.Name = "picTabClose4"
        Me.picTabClose4.Padding = New System.Windows.Forms.Padding(4)
        Me.picTabClose4.Size = New System.Drawing.Size(29, 33)
        Me.picTabClose4.TabIndex = 11
        Me.picTabClose4.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblTab4
        '
        Me.lblTab4._DataField = Nothing
        Me.lblTab4._DataFormat = Nothing
        Me.lblTab4._DataTag = Nothing
        Me.lblTab4._DataValue = Nothing
        Me.lblTab4._DisplayOnly = True
        Me.lblTab4._NextControl = Nothing
        Me.lblTab4._PreviousControl = Nothing
        Me.lblTab4.AutoEllipsis = True
        Me.lblTab4.AutoSize = False
        Me.lblTab4.BackColor = System.Drawing.Color.Transparent
        Me.lblTab4.BorderColorBottom = System.Drawing.Color.Gray
        Me.lblTab4.BorderColorLeft = System.Drawing.Color.Gray
        Me.lblTab4.BorderColorRight = System.Drawing.Color.Gray
        Me.lblTab4.BorderColorTop = System.Drawing.Color.Silver
        Me.lblTab4.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTab4.ForeColor = System.Drawing.Color.Gray
        Me.lblTab4.Location = New System.Drawing.Point(0, 0)
        Me.lblTab4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTab4.Name = "lblTab4"
        Me.lblTab4.Padding = New System.Windows.Forms.Padding(4)
        Me.lblTab4.Size = New System.Drawing.Size(240, 33)
        Me.lblTab4.TabIndex = 9
        Me.lblTab4.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Panel3
        '
        Me.Panel3.BackgroundImage = CType(resources.GetObject("Panel3.BackgroundImage"), System.Drawing.Image)
        Me.Panel3.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Panel3.Controls.Add(Me.picTabClose3)
        Me.Panel3.Controls.Add(Me.lblTab3)
        Me.Panel3.Location = New System.Drawing.Point(357, 5)
        Me.Panel3.Margin = New System.Windows.Forms.Padding(4)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(52, 33)
        Me.Panel3.TabIndex = 2
        Me.Panel3.Visible = False
        '
        'picTabClose3
        '
        Me.picTabClose3._DataField = Nothing
        Me.picTabClose3._DataFormat = Nothing
        Me.picTabClose3._DataTag = Nothing
        Me.picTabClose3._DataValue = Nothing
        Me.picTabClose3._DisplayOnly = True
        Me.picTabClose3._NextControl = Nothing
        Me.picTabClose3._PreviousControl = Nothing
        Me.picTabClose3.AutoSize = False
        Me.picTabClose3.BackColor = System.Drawing.Color.Transparent
        Me.picTabClose3.BorderColorBottom = System.Drawing.Color.Gray
        Me.picTabClose3.BorderColorLeft = System.Drawing.Color.Transparent
        Me.picTabClose3.BorderColorRight = System.Drawing.Color.Gray
        Me.picTabClose3.BorderColorTop = System.Drawing.Color.Silver
        Me.picTabClose3.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picTabClose3.Dock = System.Windows.Forms.DockStyle.Right
        Me.picTabClose3.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.picTabClose3.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.picTabClose3.Image = CType(resources.GetObject("picTabClose3.Image"), System.Drawing.Image)
        Me.picTabClose3.Location = New System.Drawing.Point(23, 0)
        Me.picTabClose3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.picTabClose3.Name = "picTabClose3"
        Me.picTabClose3.Padding = New System.Windows.Forms.Padding(4)
        Me.picTabClose3.Size = New System.Drawing.Size(29, 33)
        Me.picTabClose3.TabIndex = 11
        Me.picTabClose3.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblTab3
        '
        Me.lblTab3._DataField = Nothing
        Me.lblTab3._DataFormat = Nothing
        Me.lblTab3._DataTag = Nothing
        Me.lblTab3._DataValue = Nothing
        Me.lblTab3._DisplayOnly = True
        Me.lblTab3._NextControl = Nothing
        Me.lblTab3._PreviousControl = Nothing
        Me.lblTab3.AutoEllipsis = True
        Me.lblTab3.AutoSize = False
        Me.lblTab3.BackColor = System.Drawing.Color.Transparent
        Me.lblTab3.BorderColorBottom = System.Drawing.Color.Gray
        Me.lblTab3.BorderColorLeft = System.Drawing.Color.Gray
        Me.lblTab3.BorderColorRight = System.Drawing.Color.Gray
        Me.lblTab3.BorderColorTop = System.Drawing.Color.Silver
        Me.lblTab3.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTab3.ForeColor = System.Drawing.Color.Gray
        Me.lblTab3.Location = New System.Drawing.Point(0, 0)
        Me.lblTab3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTab3.Name = "lblTab3"
        Me.lblTab3.Padding = New System.Windows.Forms.Padding(4)
        Me.lblTab3.Size = New System.Drawing.Size(240, 33)
        Me.lblTab3.TabIndex = 9
        Me.lblTab3.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Panel2
        '
        Me.Panel2.BackgroundImage = CType(resources.GetObject("Panel2.BackgroundImage"), System.Drawing.Image)
        Me.Panel2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Panel2.Controls.Add(Me.picTabClose2)
        Me.Panel2.Controls.Add(Me.lblTab2)
        Me.Panel2.Location = New System.Drawing.Point(276, 5)
        Me.Panel2.Margin = New System.Windows.Forms.Padding(4)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(73, 33)
        Me.Panel2.TabIndex = 1
        Me.Panel2.Visible = False
        '
        'picTabClose2
        '
        Me.picTabClose2._DataField = Nothing
        Me.picTabClose2._DataFormat = Nothing
        Me.picTabClose2._DataTag = Nothing
        Me.picTabClose2._DataValue = Nothing
        Me.picTabClose2._DisplayOnly = True
        Me.picTabClose2._NextControl = Nothing
        Me.picTabClose2._PreviousControl = Nothing
        Me.picTabClose2.AutoSize = False
        Me.picTabClose2.BackColor = System.Drawing.Color.Transparent
        Me.picTabClose2.BorderColorBottom = System.Drawing.Color.Gray
        Me.picTabClose2.BorderColorLeft = System.Drawing.Color.Transparent
        Me.picTabClose2.BorderColorRight = System.Drawing.Color.Gray
        Me.picTabClose2.BorderColorTop = System.Drawing.Color.Silver
        Me.picTabClose2.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picTabClose2.Dock = System.Windows.Forms.DockStyle.Right
        Me.picTabClose2.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.picTabClose2.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.picTabClose2.Image = CType(resources.GetObject("picTabClose2.Image"), System.Drawing.Image)
        Me.picTabClose2.Location = New System.Drawing.Point(44, 0)
        Me.picTabClose2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.picTabClose2.Name = "picTabClose2"
        Me.picTabClose2.Padding = New System.Windows.Forms.Padding(4)
        Me.picTabClose2.Size = New System.Drawing.Size(29, 33)
        Me.picTabClose2.TabIndex = 10
        Me.picTabClose2.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblTab2
        '
        Me.lblTab2._DataField = Nothing
        Me.lblTab2._DataFormat = Nothing
        Me.lblTab2._DataTag = Nothing
        Me.lblTab2._DataValue = Nothing
        Me.lblTab2._DisplayOnly = True
        Me.lblTab2._NextControl = Nothing
        Me.lblTab2._PreviousControl = Nothing
        Me.lblTab2.AutoEllipsis = True
        Me.lblTab2.AutoSize = False
        Me.lblTab2.BackColor = System.Drawing.Color.Transparent
        Me.lblTab2.BorderColorBottom = System.Drawing.Color.Gray
        Me.lblTab2.BorderColorLeft = System.Drawing.Color.Gray
        Me.lblTab2.BorderColorRight = System.Drawing.Color.Gray
        Me.lblTab2.BorderColorTop = System.Drawing.Color.Silver
        Me.lblTab2.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTab2.ForeColor = System.Drawing.Color.Gray
        Me.lblTab2.Location = New System.Drawing.Point(0, 0)
        Me.lblTab2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTab2.Name = "lblTab2"
        Me.lblTab2.Padding = New System.Windows.Forms.Padding(4)
        Me.lblTab2.Size = New System.Drawing.Size(240, 33)
        Me.lblTab2.TabIndex = 8
        Me.lblTab2.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Panel1
        '
        Me.Panel1.BackgroundImage = Global.VeldaLor.My.Resources.Resources.tabDeepBlue
        Me.Panel1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Panel1.Controls.Add(Me.picTabClose1)
        Me.Panel1.Controls.Add(Me.lblTab1)
        Me.Panel1.Location = New System.Drawing.Point(7, 5)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(4)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(267, 33)
        Me.Panel1.TabIndex = 0
        '
        'picTabClose1
        '
        Me.picTabClose1._DataField = Nothing
        Me.picTabClose1._DataFormat = Nothing
        Me.picTabClose1._DataTag = Nothing
        Me.picTabClose1._DataValue = Nothing
        Me.picTabClose1._DisplayOnly = True
        Me.picTabClose1._NextControl = Nothing
        Me.picTabClose1._PreviousControl = Nothing
        Me.picTabClose1.AutoSize = False
        Me.picTabClose1.BackColor = System.Drawing.Color.Transparent
        Me.picTabClose1.BorderColorBottom = System.Drawing.Color.Gray
        Me.picTabClose1.BorderColorLeft = System.Drawing.Color.Transparent
        Me.picTabClose1.BorderColorRight = System.Drawing.Color.Gray
        Me.picTabClose1.BorderColorTop = System.Drawing.Color.Silver
        Me.picTabClose1.Dock = System.Windows.Forms.DockStyle.Right
        Me.picTabClose1.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.picTabClose1.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.picTabClose1.Image = CType(resources.GetObject("picTabClose1.Image"), System.Drawing.Image)
        Me.picTabClose1.Location = New System.Drawing.Point(238, 0)
        Me.picTabClose1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.picTabClose1.Name = "picTabClose1"
        Me.picTabClose1.Padding = New System.Windows.Forms.Padding(4)
        Me.picTabClose1.Size = New System.Drawing.Size(29, 33)
        Me.picTabClose1.TabIndex = 9
        Me.picTabClose1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.picTabClose1.Visible = False
        '
        'lblTab1
        '
        Me.lblTab1._DataField = Nothing
        Me.lblTab1._DataFormat = Nothing
        Me.lblTab1._DataTag = Nothing
        Me.lblTab1._DataValue = Nothing
        Me.lblTab1._DisplayOnly = True
        Me.lblTab1._NextControl = Nothing
        Me.lblTab1._PreviousControl = Nothing
        Me.lblTab1.AutoEllipsis = True
        Me.lblTab1.AutoSize = False
        Me.lblTab1.BackColor = System.Drawing.Color.Transparent
        Me.lblTab1.BorderColorBottom = System.Drawing.Color.Gray
        Me.lblTab1.BorderColorLeft = System.Drawing.Color.Gray
        Me.lblTab1.BorderColorRight = System.Drawing.Color.Gray
        Me.lblTab1.BorderColorTop = System.Drawing.Color.Silver
        Me.lblTab1.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.lblTab1.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.lblTab1.Location = New System.Drawing.Point(0, 0)
        Me.lblTab1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTab1.Name = "lblTab1"
        Me.lblTab1.Padding = New System.Windows.Forms.Padding(4)
        Me.lblTab1.Size = New System.Drawing.Size(267, 33)
        Me.lblTab1.TabIndex = 8
        Me.lblTab1.Text = "1. Sign In"
        Me.lblTab1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'pnlWebPage1
        '
        Me.pnlWebPage1.BackColor = System.Drawing.Color.DimGray
        Me.pnlWebPage1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlWebPage1.Location = New System.Drawing.Point(0, 39)
        Me.pnlWebPage1.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlWebPage1.Name = "pnlWebPage1"
        Me.pnlWebPage1.Size = New System.Drawing.Size(1480, 628)
        Me.pnlWebPage1.TabIndex = 22
        '
        'pnlWebPage2
        '
        Me.pnlWebPage2.BackColor = System.Drawing.Color.DimGray
        Me.pnlWebPage2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlWebPage2.Location = New System.Drawing.Point(0, 39)
        Me.pnlWebPage2.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlWebPage2.Name = "pnlWebPage2"
        Me.pnlWebPage2.Size = New System.Drawing.Size(1480, 628)
        Me.pnlWebPage2.TabIndex = 23
        Me.pnlWebPage2.Visible = False
        '
        'pnlWebPage3
        '
        Me.pnlWebPage3.BackColor = System.Drawing.Color.DimGray
        Me.pnlWebPage3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlWebPage3.Location = New System.Drawing.Point(0, 39)
        Me.pnlWebPage3.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlWebPage3.Name = "pnlWebPage3"
        Me.pnlWebPage3.Size = New System.Drawing.Size(1480, 628)
        Me.pnlWebPage3.TabIndex = 24
        Me.pnlWebPage3.Visible = False
        '
        'pnlWebPage4
        '
        Me.pnlWebPage4.BackColor = System.Drawing.Color.DimGray
        Me.pnlWebPage4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlWebPage4.Location = New System.Drawing.Point(0, 39)
        Me.pnlWebPage4.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlWebPage4.Name = "pnlWebPage4"
        Me.pnlWebPage4.Size = New System.Drawing.Size(1480, 628)
        Me.pnlWebPage4.TabIndex = 25
        Me.pnlWebPage4.Visible = False
        '
        'Timer1
        '
        Me.Timer1.Interval = 3000
        '
        'PeachAppCtrl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(120.0!, 120.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.Controls.Add(Me.pnlWebPage4)
        Me.Controls.Add(Me.pnlWebPage3)
        Me.Controls.Add(Me.pnlWebPage2)
        Me.Controls.Add(Me.pnlWebPage1)
        Me.Controls.Add(Me.pnlPreview)
        Me.Controls.Add(Me.pnlMenu)
        Me.DoubleBuffered = True
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "PeachAppCtrl"
        Me.Size = New System.Drawing.Size(1480, 667)
        Me.pnlMenu.ResumeLayout(False)
        Me.pnlNewTabButtons.ResumeLayout(False)
        Me.pnlNewFloatingTab.ResumeLayout(False)
        Me.pnlNewTab.ResumeLayout(False)
        CType(Me.imgPBSImport, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imgGLExport, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlStatus.ResumeLayout(False)
        CType(Me.imgCloseApp, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imgControlPanel, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imgXLS, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imgPDF, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlToolBar.ResumeLayout(False)
        CType(Me.imgSetup, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel5.ResumeLayout(False)
        Me.Panel4.ResumeLayout(False)
        Me.Panel3.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
