' Declares the designer-managed half of a Windows Forms user control: one field per child control
' or component, plus a Dispose override that releases the components container before the base
' control tears itself down. Nothing here creates the controls, so each field stays Nothing until
' an instance is assigned to it. Option Compare Text makes string comparisons with = and Like in
' this file ignore case, though nothing in this file compares strings.
Option Compare Text


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Pbs2WebNew
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Try/Finally makes sure the base class still releases its handle and child controls
        ' even if disposing the container throws.
        Try
            ' disposing is False when called from the finalizer, and other managed objects must
            ' not be touched then, so the container is only disposed on an explicit Dispose call.
            If disposing AndAlso components IsNot Nothing Then
                ' Disposing the container disposes each component that was registered in it. Child
                ' controls parented to this UserControl are released by the base Dispose instead,
                ' so both calls are needed.
                components.Dispose()
            End If
        Finally
            ' The base Dispose runs last, after the components it may still reference have been
            ' released.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' These are declared WithEvents, so assigning a new instance to one of these fields detaches
    ''' its Handles-bound event handlers from the old control and attaches them to the new one.
    ''' </summary>
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    ''' <summary>
    ''' Friend access lets any code in the same assembly reach these controls directly, not only
    ''' code inside this class.
    ''' </summary>
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents pnlTransType As System.Windows.Forms.Panel
    ''' <summary>
    ''' A RadioButton unchecks the other radio buttons that share its parent container, so which
    ''' buttons exclude each other depends on where they are placed, not on their order here.
    ''' </summary>
    Friend WithEvents radOrder As System.Windows.Forms.RadioButton
    Friend WithEvents radInvoice As System.Windows.Forms.RadioButton
    Friend WithEvents pnlNetManDate As System.Windows.Forms.Panel
    ''' <summary>
    ''' A DateTimePicker's Value is a full DateTime, so a time-of-day part comes with it even when
    ''' only a date is shown; date-only comparisons need .Date.
    ''' </summary>
    Friend WithEvents dteNetoMan As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents pnlDates As System.Windows.Forms.Panel
    Friend WithEvents datePeach As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents dateTo As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents dateFrom As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents pnlOrdersAfter As System.Windows.Forms.Panel
    Friend WithEvents dateOnlyAfter As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label7 As System.Windows.Forms.Label
    ''' <summary>
    ''' A LinkLabel raises LinkClicked when its link text is clicked, which is the event a handler
    ''' here would normally bind to.
    ''' </summary>
    Friend WithEvents lblViewOrders As System.Windows.Forms.LinkLabel
    Friend WithEvents btnStopProcess As System.Windows.Forms.Button
    Friend WithEvents btnPrintOrders As System.Windows.Forms.Button
    Friend WithEvents lblFileCount As System.Windows.Forms.Label
    Friend WithEvents btnOpenOrders As System.Windows.Forms.Button
    Friend WithEvents Label6 As System.Windows.Forms.Label
    ''' <summary>
    ''' SelectedIndex is -1 while no item is chosen, so any code that reads the selection must allow
    ''' for an empty choice.
    ''' </summary>
    Friend WithEvents cboOrderDef As System.Windows.Forms.ComboBox
    Friend WithEvents txtOrderStatus As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtOrderImportLocation As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents btnImportOrders As System.Windows.Forms.Button
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents chkAccount As System.Windows.Forms.CheckBox
    Friend WithEvents chkAlternates As System.Windows.Forms.CheckBox
    Friend WithEvents txtBillTo As System.Windows.Forms.TextBox
    Friend WithEvents chkBillTo As System.Windows.Forms.CheckBox
    Friend WithEvents txtCustCode As System.Windows.Forms.TextBox
    Friend WithEvents chkCustCode As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents picCWait As System.Windows.Forms.PictureBox
    Friend WithEvents picPWait As System.Windows.Forms.PictureBox
    Friend WithEvents picCErr As System.Windows.Forms.PictureBox
    Friend WithEvents picPErr As System.Windows.Forms.PictureBox
    Friend WithEvents picCTick As System.Windows.Forms.PictureBox
    Friend WithEvents picPTick As System.Windows.Forms.PictureBox
    Friend WithEvents lblFTPStatus As System.Windows.Forms.Label
    Friend WithEvents chkFTPCust As System.Windows.Forms.CheckBox
    Friend WithEvents chkFTPProd As System.Windows.Forms.CheckBox
    Friend WithEvents btnSend2FTP As System.Windows.Forms.Button
    Friend WithEvents txtFTPAddress As System.Windows.Forms.TextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents txtFTPPwd As System.Windows.Forms.TextBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents txtFTPUsername As System.Windows.Forms.TextBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents btnOpenCustomer As System.Windows.Forms.Button
    Friend WithEvents lblCustStatus As System.Windows.Forms.Label
    Friend WithEvents txtMktCode As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txtCustExportLocation As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents btnExportCustomers As System.Windows.Forms.Button
    Friend WithEvents chkExportCustHeaders As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents btnOpenProduct As System.Windows.Forms.Button
    Friend WithEvents lblProdStatus As System.Windows.Forms.Label
    Friend WithEvents chkActiveOnly As System.Windows.Forms.CheckBox
    Friend WithEvents chkNegStkAsZero As System.Windows.Forms.CheckBox
    Friend WithEvents chkPriceList As System.Windows.Forms.CheckBox
    Friend WithEvents txtQtyMask As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtPrefSupp As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtGrpCode As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtProdExportLocation As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btnExportProducts As System.Windows.Forms.Button
    Friend WithEvents chkExportProdHeaders As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' ToolTip is a component, not a control, so it is not disposed along with the child controls;
    ''' the container disposal in Dispose releases it only if it was added to components.
    ''' </summary>
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    ''' <summary>
    ''' A Windows Forms Timer raises Tick on the UI thread through the message loop, so its handlers
    ''' can update controls without Invoke. Tick also cannot fire while that thread is busy.
    ''' </summary>
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    ''' <summary>
    ''' A ToolStripStatusLabel is a ToolStripItem rather than a Control, so it sits in
    ''' StatusStrip1's Items collection and not in any Controls collection.
    ''' </summary>
    Friend WithEvents lblStatus As System.Windows.Forms.ToolStripStatusLabel

End Class
