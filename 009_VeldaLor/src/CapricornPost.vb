' Hosts a CapricornPostPanel in a fixed-single-border form, and readCommand must be called first
' to build and fit the panel.
Option Compare Text

Imports System.Net.WebRequestMethods

Public Class CapricornPost
    Private WithEvents ev As CapricornPostPanel
    Public returnResults As String = ""
    Sub readCommand(params() As String)
        InitializeComponent()
        Dim myCommand As String = ""
        myCommand = String.Join("~", params.ToArray())

        ev = New CapricornPostPanel(myCommand)
        Me.Width = ev.Width
        Me.Height = ev.Height
        Me.Controls.Add(ev)
        Me.CenterToParent()
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle


    End Sub

    Sub DataCallResult(ByVal status As String) Handles ev.CPEvents
        If status.Split(":")(0) = "close" Then
            ' Only the part between the first and second colon is kept, so "close:OK:1" stores
            ' "OK".
            returnResults = status.Split(":")(1)
            Me.Close()
        End If
        If status = "resize" Then
            Me.Width = ev.Width
            Me.Height = ev.Height

        End If

    End Sub

End Class
