' Hosts four views (GenerateStats, Optimise, Options, NewPeriod) in pnlMain, shows one at a time,
' and forwards status text from GenStats to the host through CPEvents. On load it adds all four
' views hidden and centred, and splits the host's parameter string into the shared server IP and
' database location, which are copied to GenStats. It then opens the requested view. Menu panels,
' pictures and labels route clicks to four open methods. Each open method refuses to switch while
' share.share_processIsRunning is set, and otherwise highlights its menu panel and shows only its
' own view.
Imports PeachOnlineServer

Public Class ControlPanel
    Inherits UserControl
    ''' <summary>
    ''' WithEvents is required for the Handles GenStats.GSEvents clause on DataCallResult to bind.
    ''' </summary>
    Private WithEvents GenStats As New GenerateStats
    Dim OptDB As New Optimise
    Dim OptSetup As New Options
    Dim NewPD As New NewPeriod
    Dim pol As New PeachOnlineServer.PeachOnlineServer
    ''' <summary>
    ''' Set by the constructor and read only in ControlPanel_Load, so the host must supply it when
    ''' the control is constructed.
    ''' </summary>
    Dim parentParams As String = ""
    Public Event CPEvents(ByVal Status As String)

    ''' <summary>
    ''' This is the only place CPEvents is raised, so the host receives both its own calls and the
    ''' status text relayed from GenStats.
    ''' </summary>
    Public Sub CallParentForm(ByVal s As String)
        RaiseEvent CPEvents(s)
    End Sub
    ''' <summary>
    ''' Status text raised by GenStats is passed unchanged to the host through CPEvents.
    ''' </summary>
    Public Sub DataCallResult(ByVal status As String) Handles GenStats.GSEvents
        CallParentForm(status)
    End Sub

    Public Sub New(Optional ByVal params As String = "")
        InitializeComponent()
        parentParams = params
    End Sub

    Private Sub ControlPanel_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' All four views are added once here and then only toggled by Visible and BringToFront, so
        ' each keeps its state while it is hidden.
        Me.pnlMain.Controls.Add(Me.GenStats)
        Me.pnlMain.Controls.Add(Me.OptDB)
        Me.pnlMain.Controls.Add(Me.OptSetup)
        Me.pnlMain.Controls.Add(Me.NewPD)
        GenStats.Visible = False
        OptDB.Visible = False
        OptSetup.Visible = False
        NewPD.Visible = False
        ' Centring uses floating division and is then converted to Integer. For example, panel
        ' height 400 and view height 200 give Top 100. The position is computed only at load, so a
        ' later resize of pnlMain does not recentre the views.
        GenStats.Top = Me.pnlMain.Height / 2 - GenStats.Height / 2
        GenStats.Left = Me.pnlMain.Width / 2 - GenStats.Width / 2
        OptDB.Top = Me.pnlMain.Height / 2 - OptDB.Height / 2
        OptDB.Left = Me.pnlMain.Width / 2 - OptDB.Width / 2
        OptSetup.Top = Me.pnlMain.Height / 2 - OptSetup.Height / 2
        OptSetup.Left = Me.pnlMain.Width / 2 - OptSetup.Width / 2
        NewPD.Top = Me.pnlMain.Height / 2 - NewPD.Height / 2
        NewPD.Left = Me.pnlMain.Width / 2 - NewPD.Width / 2
        ' The host passes fields separated by "~": field 1 is the server IP, field 2 the database
        ' location and field 3 the startup view. Field 0 is ignored. A missing field reads as empty
        ' (the default empty string opens Generate Stats with no server or location).
        ' For example, "x~srv~C:\Data~eom" opens New Period.
        Dim s() As String = (Me.parentParams & "~~~").Split("~"c)
        ' The values go into share first; GenStats receives its own copies below because it is
        ' handed them directly.
        share.share_serverIP = s(1)
        share.share_dbLocation = s(2)
        Me.lblDBLcn.Text = share.share_dbLocation
        GenStats.serverIP = share.share_serverIP
        GenStats.dbLocation = share.share_dbLocation
        ' UCase makes the view name case-insensitive, BACKUP opens the same view as OPTIONS, and
        ' unknown text falls back to Generate Stats. The handlers ignore their arguments, so
        ' Nothing is passed. If share_processIsRunning is already true at this point, the open
        ' method shows its message and no view is visible.
        Select Case UCase(s(3))
            Case "GENSTATS" : Call pnlGenStats_Click(Me, Nothing)
            Case "OPTIMISE" : Call pnlOptimiseDB_Click(Me, Nothing)
            Case "EOM" : Call pnlNewPeriod_Click(Me, Nothing)
            Case "OPTIONS" : Call pnlOptions_Click(Me, Nothing)
            Case "BACKUP" : Call pnlOptions_Click(Me, Nothing)
            Case Else : Call pnlGenStats_Click(Me, Nothing)
        End Select
    End Sub

    ''' <summary>
    ''' The highlight stays until the pointer enters pnlMenu, which resets every label to silver.
    ''' </summary>
    Private Sub pnlGenStats_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlGenStats.MouseEnter
        Me.lblGenStats.ForeColor = Color.White
    End Sub

    Private Sub pnlMenu_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlMenu.MouseEnter
        Me.lblGenStats.ForeColor = Color.Silver
        Me.lblOptimiseDB.ForeColor = Color.Silver
        Me.lblOptions.ForeColor = Color.Silver
        Me.lblNewPeriod.ForeColor = Color.Silver
    End Sub

    Private Sub pnlOptimiseDB_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlOptimiseDB.Click
        Call openOptimise()
    End Sub

    Private Sub pnlOptimiseDB_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlOptimiseDB.MouseEnter
        Me.lblOptimiseDB.ForeColor = Color.White
    End Sub

    Private Sub pnlOptions_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlOptions.Click
        openOptions()
    End Sub

    ''' <summary>
    ''' The panel, its picture and its label each route to the same method, because a click on a
    ''' child control raises that child's Click event and not the panel's.
    ''' </summary>
    Private Sub pnlGenStats_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlGenStats.Click
        opengenStats()
    End Sub

    Private Sub picGenStats_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picGenStats.Click
        opengenStats()
    End Sub

    Private Sub lblGenStats_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblGenStats.Click
        opengenStats()
    End Sub

    ''' <summary>
    ''' The same guard appears in all four open methods, so a running process keeps the current view
    ''' in place. Setting the other panels' BackgroundImage to Nothing leaves only one menu item
    ''' highlighted.
    ''' </summary>
    Private Sub opengenStats()
        If share.share_processIsRunning Then
            MsgBox("Please wait until process has finished...", MsgBoxStyle.Information)
            Exit Sub
        End If
        Me.pnlGenStats.BackgroundImage = My.Resources.Blue_Gradient_Button
        Me.pnlOptimiseDB.BackgroundImage = Nothing
        Me.pnlOptions.BackgroundImage = Nothing
        Me.pnlNewPeriod.BackgroundImage = Nothing
        Me.GenStats.Visible = True
        Me.NewPD.Visible = False
        Me.OptDB.Visible = False
        Me.OptSetup.Visible = False
        ' BringToFront puts the shown view on top of the z-order inside pnlMain, in front of the
        ' hidden views.
        Me.GenStats.BringToFront()
    End Sub

    ''' <summary>
    ''' This follows the same pattern as opengenStats, but marks pnlOptions and shows OptSetup.
    ''' </summary>
    Private Sub openOptions()
        If share.share_processIsRunning Then
            MsgBox("Please wait until process has finished...", MsgBoxStyle.Information)
            Exit Sub
        End If
        Me.pnlGenStats.BackgroundImage = Nothing
        Me.pnlOptimiseDB.BackgroundImage = Nothing
        Me.pnlNewPeriod.BackgroundImage = Nothing
        Me.pnlOptions.BackgroundImage = My.Resources.Blue_Gradient_Button
        Me.GenStats.Visible = False
        Me.NewPD.Visible = False
        Me.OptDB.Visible = False
        Me.OptSetup.Visible = True
        Me.OptSetup.BringToFront()
    End Sub

    ''' <summary>
    ''' This follows the same pattern, marking pnlOptimiseDB and showing OptDB.
    ''' </summary>
    Private Sub openOptimise()
        If share.share_processIsRunning Then
            MsgBox("Please wait until process has finished...", MsgBoxStyle.Information)
            Exit Sub
        End If
        Me.pnlOptimiseDB.BackgroundImage = My.Resources.Blue_Gradient_Button
        Me.pnlGenStats.BackgroundImage = Nothing
        Me.pnlOptions.BackgroundImage = Nothing
        Me.pnlNewPeriod.BackgroundImage = Nothing
        Me.GenStats.Visible = False
        Me.NewPD.Visible = False
        Me.OptDB.Visible = True
        Me.OptSetup.Visible = False
        Me.OptDB.BringToFront()
    End Sub

    ''' <summary>
    ''' This follows the same pattern, marking pnlNewPeriod and showing NewPD; the EOM startup value
    ''' also lands here.
    ''' </summary>
    Private Sub openNewPeriod()
        If share.share_processIsRunning Then
            MsgBox("Please wait until process has finished...", MsgBoxStyle.Information)
            Exit Sub
        End If
        Me.pnlGenStats.BackgroundImage = Nothing
        Me.pnlOptimiseDB.BackgroundImage = Nothing
        Me.pnlOptions.BackgroundImage = Nothing
        Me.pnlNewPeriod.BackgroundImage = My.Resources.Blue_Gradient_Button
        Me.NewPD.Visible = True
        Me.OptDB.Visible = False
        Me.OptSetup.Visible = False
        Me.GenStats.Visible = False
        Me.NewPD.BringToFront()
    End Sub

    Private Sub picOptions_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picOptions.Click
        openOptions()
    End Sub

    Private Sub lblOptions_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblOptions.Click
        openOptions()
    End Sub

    ''' <summary>
    ''' The picture and label forward to openOptimise, just as pnlOptimiseDB_Click does.
    ''' </summary>
    Private Sub picOptimiseDB_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picOptimiseDB.Click
        openOptimise()
    End Sub

    Private Sub lblOptimiseDB_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblOptimiseDB.Click
        openOptimise()
    End Sub

    Private Sub pnlOptions_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlOptions.MouseEnter
        Me.lblOptions.ForeColor = Color.White
    End Sub

    Private Sub pnlNewPeriod_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlNewPeriod.Click
        openNewPeriod()
    End Sub

    ''' <summary>
    ''' Like the other hover handlers, this only whitens the label; pnlMenu_MouseEnter restores it
    ''' to silver.
    ''' </summary>
    Private Sub pnlNewPeriod_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlNewPeriod.MouseEnter
        Me.lblNewPeriod.ForeColor = Color.White
    End Sub

    ''' <summary>
    ''' The picture and label both forward to openNewPeriod, so every part of the menu item behaves
    ''' alike.
    ''' </summary>
    Private Sub picNewPeriod_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picNewPeriod.Click
        openNewPeriod()
    End Sub

    Private Sub lblNewPeriod_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblNewPeriod.Click
        openNewPeriod()
    End Sub

End Class
