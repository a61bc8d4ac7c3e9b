' Wraps a WeldaRen panel in a borderless form: readCommand must run first to build the panel from
' the arguments joined with "~", after which the panel's CPEvents resize or close the form and
' leave any close payload in returnResults.
Option Compare Text

Imports System.Net.WebRequestMethods

Public Class Capricorn
    Private WithEvents ev As WeldaRen
    Public returnResults As String = ""
    Sub readCommand(params() As String)
        InitializeComponent()
        Dim myCommand As String = ""
        myCommand = String.Join("~", params.ToArray())

        ev = New WeldaRen(myCommand)
        Me.Width = ev.Width
        Me.Height = ev.Height
        Me.Controls.Add(ev)
        Me.CenterToParent()
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None


    End Sub

    Sub DataCallResult(ByVal status As String) Handles ev.CPEvents
        ' Option Compare Text makes this comparison case-insensitive, so "Close:x" also closes the
        ' form.
        If status.Split(":")(0) = "close" Then
            returnResults = status.Split(":")(1)
            Me.Close()
        End If
        If status = "resize" Then
            Me.Width = ev.Width
            Me.Height = ev.Height

        End If
    End Sub

End Class
