' Wraps a TyroEftPos control built from the params joined with "~", then closes once it reports
' "close:<result>", leaving the result in returnResults.
Option Compare Text
Imports System.Drawing.Drawing2D
Public Class EftPos
    Public returnResults As String = ""
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Private WithEvents ev As TyroEftPos
    Public Sub readCommand(params() As String)
        InitializeComponent()
        Dim eftPayCommand As String = ""
        eftPayCommand = String.Join("~", params.ToArray)

        ev = New TyroEftPos(eftPayCommand)
        Me.Width = ev.Width + 10
        Me.Height = ev.Height + 10

        Me.Controls.Add(ev)
        Me.CenterToParent()
    End Sub
    Public Sub DataCallResult(ByVal status As String) Handles ev.CPEvents
        ' Only the text between the first and second colons is kept.
        If status.Split(":")(0) = "close" Then
            returnResults = status.Split(":")(1)
            Me.Close()
        End If
    End Sub
End Class
