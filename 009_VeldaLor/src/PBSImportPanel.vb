' Hosts a PBSImport control in a form: readCommand builds and sizes it from params 1 to 4, and a
' "close:" status event stores its result and closes the form.
Option Compare Text

Public Class PBSImportPanel
    WithEvents pi As PBSImport

    Public returnResults As String = ""

    Public Sub readCommand(ByVal params As String())
        InitializeComponent()
        pi = New PBSImport("")
        pi.DBLocation = params(1)
        pi.ServerIP = params(2)
        pi.helpLink = params(3)
        pi.user = params(4)
        Me.Width = pi.Width + 20
        Me.Height = pi.Height + 42
        Me.MinimumSize = New Size(pi.Width + 20, pi.Height + 42)
        Me.Controls.Add(pi)
        pi.Dock = DockStyle.Fill
        Me.Text = "XLSImport"
        Me.CenterToParent()
    End Sub

    Sub DataCallResult(ByVal status As String) Handles pi.PBSImpEvents
        'look for closing event
        If status.Split(":")(0) = "close" Then
            ' Only the text between the first and second colons is kept.
            returnResults = status.Split(":")(1)
            Me.Close()
        End If
    End Sub
End Class
