' Hosts one general-ledger export control, chosen by a command argument, and sizes the form to fit
' it. readCommand must run first, because the closing handler uses whichever control matches
' GLType. A close request from the control sets returnResults and closes the form. A close first
' hides any visible transaction grid panel instead of closing, and otherwise saves options.
Option Compare Text
Option Explicit On

Imports System.Windows.Forms.Form

Public Class GLExport
    Private WithEvents evXero As GLXero
    Private WithEvents evMyob As GLMYOB
    Private WithEvents evQB As GLQuickBooks
    Public returnResults As String = ""
    Dim GLType As String = ""

    Sub readCommand(ByVal params() As String)
        InitializeComponent()
        Dim sCmdInfo As String = ""

        ' The control gets every argument as one string, e.g. {"a","xero","b"} becomes "a~xero~b";
        ' params needs at least two elements.
        sCmdInfo = String.Join("~", params.ToArray())
        GLType = params(1)

        If LCase(GLType) = "xero" Then
            evXero = New GLXero(sCmdInfo)
            Me.Width = evXero.Width
            Me.Height = evXero.Height
            Me.Controls.Add(evXero)
            Me.Text = "GLExport - Xero"
        ElseIf LCase(GLType) = "myob" Then
            evMyob = New GLMYOB(sCmdInfo)
            Me.Width = evMyob.Width
            Me.Height = evMyob.Height
            Me.Controls.Add(evMyob)
            Me.Text = "GLExport - MYOB"
        ElseIf LCase(GLType) = "qb" Then
            evQB = New GLQuickBooks(sCmdInfo)
            Me.Width = evQB.Width
            Me.Height = evQB.Height
            Me.Controls.Add(evQB)
            Me.Text = "GLExport - QuickBooks"
        End If

        Me.CenterToParent()
    End Sub

    Public Sub DataCallResult(ByVal status As String) Handles evXero.GLEvents, evMyob.GLEvents, evQB.GLEvents
        ' Only "close" acts; for "close:done:x" returnResults becomes "done", the second
        ' colon-separated segment.
        Select Case status.Split(":")(0)
            Case "close"
                returnResults = status.Split(":")(1)
                Me.Close()
        End Select
    End Sub

    Private Sub GLExport_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If LCase(GLType) = "xero" Then
            If evXero.pnlTrnGrid.Visible Then
                evXero.pnlTrnGrid.Visible = False
                ' Cancelling leaves the form open, so the next close runs updateOptions.
                e.Cancel = True
            Else
                evXero.updateOptions()
            End If
        ElseIf LCase(GLType) = "myob" Then
            If evMyob.pnlTrnGrid.Visible Then
                evMyob.pnlTrnGrid.Visible = False
                e.Cancel = True
            Else
                evMyob.updateOptions()
            End If
        ElseIf LCase(GLType) = "qb" Then
            If evQB.pnlTrnGrid.Visible Then
                evQB.pnlTrnGrid.Visible = False
                e.Cancel = True
            Else
                evQB.updateOptions()
            End If
        End If
    End Sub
End Class
