''' <summary>
''' Places the control panel for one view and shows its status messages in the title bar.
''' Usage: ControlPanelHost.exe VIEW DATAFOLDER [SERVER]   (VIEW: GENSTATS, OPTIMISE, EOM, OPTIONS or BACKUP;
''' no SERVER works on the data folder in-process, SERVER 127.0.0.1:8080 goes through the web host, signed in with its token).
''' </summary>
Public Class HostForm
    Inherits Form

    Private WithEvents cp As ControlPanel.ControlPanel

    Public Sub New(view As String, dbLocation As String, serverIP As String)
        ' Signs in to the server first: its token goes where 009's views (statistics, new period) read it.
        If serverIP > "" Then VeldaLor.GlobalSettings.mToken = New Net.WebClient().UploadString("http://" & serverIP & "/peachonline/peachonlineserver.aspx", "f=getservertoken")
        cp = New ControlPanel.ControlPanel("x~" & serverIP & "~" & dbLocation & "~" & view)
        ClientSize = cp.Size
        Controls.Add(cp)
        Text = "Control Panel - " & view
    End Sub

    Private Sub cp_CPEvents(Status As String) Handles cp.CPEvents
        Text = Status
    End Sub

    <STAThread()>
    Public Shared Sub Main(args As String())
        Application.EnableVisualStyles()
        Application.Run(New HostForm(args(0), args(1), If(args.Length > 2, args(2), "")))
    End Sub
End Class
