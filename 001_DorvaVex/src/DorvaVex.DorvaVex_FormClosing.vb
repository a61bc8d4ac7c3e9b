' Runs SaveIniFile from the form's FormClosing event, so it happens on every close attempt.
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.String
Imports System.Net.Mail
Imports System.Environment
Imports System.Math

Partial Public Class DorvaVex
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Leaves e.Cancel untouched, so this handler never cancels the close.
    ''' </summary>
    Private Sub DorvaVex_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' Write to the inifile
        SaveIniFile()

    End Sub

End Class
