Option Compare Text
Imports System.IO

''' <summary>
''' Places PeachAppCtrl and answers its AppEvent ("VeldaLor:caption|repair|reload|close:text"). The
''' web host's address (setting WebHost) is handed to the control through its own v12url.ini.
''' </summary>
Public Class HostForm
    Inherits Form

    Private WithEvents app As VeldaLor.PeachAppCtrl

    Public Sub New()
        Text = "VeldaLor"
        Size = New Size(1280, 800)
        ' The control's own folders, made beforehand as an installer would (it asks Windows ACLs for them otherwise).
        For Each folder In {VeldaLor.GlobalSettings.storeFolder, VeldaLor.GlobalSettings.exportFolder, VeldaLor.GlobalSettings.uploadFolder, VeldaLor.GlobalSettings.chromeCacheLocation}
            Directory.CreateDirectory(folder)
        Next
        placeLayouts()
        File.WriteAllText(VeldaLor.GlobalSettings.storeFolder & "\v12url.ini", "http://" & My.Settings.WebHost & "/v12/mdimenu.aspx" & vbCrLf)
        startApp()
    End Sub

    ''' <summary>
    ''' The report layouts shipped beside the program that the store folder lacks are placed there, as an installer
    ''' would; the store's own copies stay.
    ''' </summary>
    Public Shared Sub placeLayouts()
        For Each rdl In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.rdl")
            If Not File.Exists(VeldaLor.GlobalSettings.storeFolder & "\" & Path.GetFileName(rdl)) Then File.Copy(rdl, VeldaLor.GlobalSettings.storeFolder & "\" & Path.GetFileName(rdl))
        Next
    End Sub

    Private Sub startApp()
        app = New VeldaLor.PeachAppCtrl With {.Dock = DockStyle.Fill}
        Controls.Add(app)
    End Sub

    Private Sub app_AppEvent(sender As Object, e As EventArgs) Handles app.AppEvent
        Dim parts() As String = CStr(sender).Split(New Char() {":"c}, 3)
        Select Case parts(1)
            Case "caption"
                Text = parts(2)
            Case "repair", "reload"
                Controls.Remove(app)
                app.Dispose()
                startApp()
            Case "close"
                Close()
        End Select
    End Sub
End Class
