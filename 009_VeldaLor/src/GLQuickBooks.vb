Option Compare Text

Imports System.IO
Imports System.Windows.Forms
Imports System.Net.Mail
Imports PeachOnlineServer

Imports System.Net.Http
Imports System.Net.Http.Headers

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class GLQuickBooks
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes sure the base class releases its window handle even if disposing the
        ' components throws.
        Try
            ' When disposing is False the call comes from the finalizer, so other managed objects
            ' must not be touched then.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents radVCloud As System.Windows.Forms.RadioButton
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents txtFillNameWith As System.Windows.Forms.TextBox
    Friend WithEvents chkBlankMemo As System.Windows.Forms.CheckBox
    Friend WithEvents chkMemoToDecr As System.Windows.Forms.CheckBox
    Friend WithEvents Label22 As Windows.Forms.Label
    Friend WithEvents txtAddToReplace As Windows.Forms.TextBox
    Friend WithEvents chkExportIESales As Windows.Forms.CheckBox
    Friend WithEvents PictureBox8 As Windows.Forms.PictureBox
    Friend WithEvents chkNoCRExport As Windows.Forms.CheckBox

    ''' <summary>
    ''' Both totals start at zero when the control is created.
    ''' </summary>
    Dim TotalCredit, TotalDebit As Double   'For control totals
    Dim CredCtrl, CredCtrl_Name As String   'Credit control code and Name
    Dim CustCtrl As String  'Customer control for Debtors file
    Dim NameColumn As String    'Name column to determine if supplier name or first name
    Dim PurchCtrl, PurchCtrl_Name, GSTInputCtrl, GSTInputCtrl_Name As String   'Purchases & GST control codes and Names
    Dim GIFreightCtrl, GIFreightCtrl_Name As String     'For GI Freight clearing (AR or AP)

End Class
