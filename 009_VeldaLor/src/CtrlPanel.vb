' Hosts one tool control at a time inside pnlCtrlPanel: each public entry point builds a control,
' copies connection values from the params array onto it, sizes the form to fit and centres it on
' its parent. Only the options screen reports back. Its optionsEvent is relayed outward through
' CtrlPanelEvents. Closing is blocked while Tag reads "Processing", and the Shown handler nudges
' the centred form by a fixed offset.
Option Compare Text
Imports System.Windows.Forms

Public Class CtrlPanel
    Public Event CtrlPanelEvents(ByVal Status As String)
    ''' <summary>
    ''' Created with the form and declared WithEvents so CPOptionsEvent hears its events, but it
    ''' only joins the panel when options() is called.
    ''' </summary>
    Private WithEvents CPoptions As New Options

    Private Sub CtrlPanel_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Under Option Compare Text this match ignores case; whatever sets Tag controls whether
        ' the user can close the form.
        If Me.Tag = "Processing" Then
            MsgBox("Please wait until process has finished...", MsgBoxStyle.Information)
            e.Cancel = True
            Exit Sub
        End If
        Exit Sub
    End Sub

    Private Sub CtrlPanel_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' iniFolder is assigned before DisplayPrinters runs; the form takes the control's size plus 20
    ''' wide and 42 high, so a 600x400 control gives a 620x442 form.
    ''' </summary>
    Public Sub options()
        CPoptions.iniFolder = storeFolder
        CPoptions.DisplayPrinters()
        Me.Width = CPoptions.Width + 20
        Me.Height = CPoptions.Height + 42
        pnlCtrlPanel.Controls.Add(CPoptions)
        Me.CenterToParent()
    End Sub
    ''' <summary>
    ''' Reads params(1) as server address, params(2) as database location and params(4) as user, so
    ''' the array needs at least five elements or indexing throws; params(0) and params(3) are not
    ''' read here.
    ''' </summary>
    Public Sub optimise(params() As Object)
        Dim ctrlOpt As New Optimise
        ctrlOpt.serverIP = params(1)
        ctrlOpt.DBLocation = params(2)
        ctrlOpt.user = params(4)
        Me.Width = ctrlOpt.Width + 20
        Me.Height = ctrlOpt.Height + 42
        pnlCtrlPanel.Controls.Add(ctrlOpt)
        Me.CenterToParent()
    End Sub
    Public Sub workstationbackup(params() As Object)
        Dim clientBackup As New ClientFromServerCopy
        clientBackup.serverIP = params(1)
        clientBackup.dbLocation = params(2)
        clientBackup.user = params(4)
        Me.Width = clientBackup.Width + 20
        Me.Height = clientBackup.Height + 42
        pnlCtrlPanel.Controls.Add(clientBackup)
        Me.CenterToParent()
    End Sub
    ''' <summary>
    ''' Only params(1) and params(2) are read, so three elements suffice.
    ''' </summary>
    Public Sub genstats(params() As Object)
        Dim generateStats As New GenerateStats
        generateStats.serverIP = params(1)
        generateStats.dbLocation = params(2)
        Me.Width = generateStats.Width + 20
        Me.Height = generateStats.Height + 42
        pnlCtrlPanel.Controls.Add(generateStats)
        Me.CenterToParent()
    End Sub
    Public Sub eom(params() As Object)
        Dim eomProcess As New NewPeriod
        eomProcess.serverIP = params(1)
        eomProcess.dbLocation = params(2)
        Me.Width = eomProcess.Width + 20
        Me.Height = eomProcess.Height + 42
        pnlCtrlPanel.Controls.Add(eomProcess)
        Me.CenterToParent()
    End Sub

    ''' <summary>
    ''' Overload taking params does nothing; the parameterless options() is the one that shows the
    ''' options control.
    ''' </summary>
    Public Sub options(ByVal params() As Object)
        ' Nothing to do Is Options
    End Sub

    Public Sub backup(ByVal params() As Object)
        ' Nothing to do with backup in Ctrl Panel
    End Sub
    Public Sub remotefilemgr(ByVal params() As Object)
        Dim remoteFM As New RemoteFileManager

        remoteFM.serverIP = params(1)
        remoteFM.DBLocation = params(2)
        remoteFM.UserName = params(4)
        Me.Width = remoteFM.Width + 20
        Me.Height = remoteFM.Height + 42
        pnlCtrlPanel.Controls.Add(remoteFM)
        Me.CenterToParent()
    End Sub

    ''' <summary>
    ''' Only these three statuses are forwarded, unchanged; any other status from the options
    ''' control is dropped.
    ''' </summary>
    Public Sub CPOptionsEvent(ByVal status As String) Handles CPoptions.optionsEvent
        If status = "clearcache" Then RaiseEvent CtrlPanelEvents("clearcache")
        If status = "reloadurl" Then RaiseEvent CtrlPanelEvents("reloadurl")
        If status = "closeoptions" Then RaiseEvent CtrlPanelEvents("closeoptions")
    End Sub
    Private Sub pnlCtrlPanel_Paint(sender As Object, e As PaintEventArgs) Handles pnlCtrlPanel.Paint

    End Sub

    ''' <summary>
    ''' Runs after the entry point's CenterToParent, shifting the form 36 down and 18 right of
    ''' centre.
    ''' </summary>
    Private Sub CtrlPanel_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Me.Top += 36
        Me.Left += 18
    End Sub
End Class
