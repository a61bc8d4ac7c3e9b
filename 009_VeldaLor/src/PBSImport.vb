' Option Compare Text makes string comparisons with =, <, > and Like in this file ignore case. The
' rest is the designer-managed half of a partial UserControl. It declares the child controls the
' control hosts and a component container that Dispose releases. It also holds private string
' fields for values supplied by a parent, and a public event of type PBSImpEventsEventHandler for
' raising notifications to whoever hosts the control.
Option Compare Text

Imports PBS
Imports PBS.Data
Imports PBS.General
Imports PBS.Data.clsDatabase
Imports System.Data.SqlClient
Imports PBS.Business
Imports PBS.Printing

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class PBSImport
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes sure the base Dispose still runs, and the control's handle and
        ' children are released, even if releasing the component list throws.
        Try
            ' When disposing is False the call comes from the finalizer, so managed objects must
            ' not be touched. The null check covers the case where no components were ever put
            ' into the container.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets Handles clauses elsewhere in the partial class bind to these controls.
    ''' Assigning a new instance to a field moves those handlers to the new object.
    ''' </summary>
    Friend WithEvents pnlUpdateBox As System.Windows.Forms.Panel
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents txtAllCnt As System.Windows.Forms.TextBox
    Friend WithEvents txtAddCnt As System.Windows.Forms.TextBox
    Friend WithEvents txtEditCnt As System.Windows.Forms.TextBox
    Friend WithEvents lblSkipped As System.Windows.Forms.Label
    Friend WithEvents btnAll As System.Windows.Forms.Button
    Friend WithEvents btnNewOnly As System.Windows.Forms.Button
    Friend WithEvents btnEditOnly As System.Windows.Forms.Button
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents pnlUpdate As System.Windows.Forms.Panel
    Friend WithEvents lnkExport As System.Windows.Forms.LinkLabel
    Friend WithEvents pnlArea As System.Windows.Forms.Panel
    Friend WithEvents cboArea As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents dgData As System.Windows.Forms.DataGridView
    Friend WithEvents lnkLoadXLS As System.Windows.Forms.LinkLabel
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblBusiness As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents lblStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblFileName As System.Windows.Forms.Label
    Friend WithEvents cboType As System.Windows.Forms.ComboBox
    Friend WithEvents lblDBLcn As System.Windows.Forms.Label
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents picCloseUpdate As System.Windows.Forms.PictureBox
    Friend WithEvents picHelpLink As System.Windows.Forms.PictureBox
    Friend WithEvents cboFilter As System.Windows.Forms.ComboBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents lblUpdateCount As System.Windows.Forms.Label
    Friend WithEvents RichTextBox1 As System.Windows.Forms.RichTextBox
    Friend WithEvents pnlUpdateOversizeWarn As System.Windows.Forms.Panel
    Friend WithEvents lblUpdateOversizeWarn As System.Windows.Forms.Label
    Friend WithEvents pnlFloatingMsg As System.Windows.Forms.Panel
    Friend WithEvents txtMsgLine2 As System.Windows.Forms.TextBox
    Friend WithEvents txtMsgLine1 As System.Windows.Forms.TextBox
    Friend WithEvents pnlFiltering As System.Windows.Forms.Panel
    Friend WithEvents txtFreeFilter As System.Windows.Forms.TextBox
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    ''' <summary>
    ''' A Windows Forms Timer raises Tick on the UI thread, so its handlers can update these
    ''' controls directly.
    ''' </summary>
    Friend WithEvents Timer1 As System.Windows.Forms.Timer

    ' Stuff coming in from parent
    Dim _parentmtoken As String
    ''' <summary>
    ''' Dim at class level is Private, so these values can only be assigned by code inside this
    ''' class, such as constructors or members in the other part.
    ''' </summary>
    Dim _DBLocation As String
    Dim _ServerIP As String
    Dim _user As String
    Dim _helpLink As String

    ' Suff defined here

    Public Event PBSImpEvents As PBSImpEventsEventHandler

End Class
