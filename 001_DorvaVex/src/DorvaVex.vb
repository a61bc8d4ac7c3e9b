' Holds the designer-managed half of a Windows Forms window that works with parts data. It
' declares every control as an event-bound field and tears the component container down in
' Dispose. It also keeps form-wide state that the form's methods share. That state covers file
' locations built from Share settings, running counters for matched, unmatched and not-listed
' parts, and DAO database and recordset handles alongside ADO.NET DataSets. Each field initializer
' runs once per form instance, before the constructor calls InitializeComponent, so paths and
' counters reflect the values present when the form is created.
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Security.Cryptography
' For Accessing the client's systems
Imports Microsoft.Office.Interop
Imports System.IO
Imports System.Runtime.InteropServices
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Zip

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DorvaVex
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally guarantees MyBase.Dispose runs even if disposing the component container
        ' throws, so the base form's resources are still released.
        Try
            ' When disposing is False the call comes from the finalizer, so managed objects are
            ' left alone; AndAlso skips the second test in that case, and the Nothing test guards
            ' a form whose container was never created.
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
    ''' WithEvents lets methods declared with a Handles clause on these controls receive their
    ''' events; assigning a new control to one of these fields unhooks those handlers from the old
    ''' control and hooks them to the new one. Friend scope lets other code in the same assembly
    ''' reach the controls directly.
    ''' </summary>
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents txtCompanyName As System.Windows.Forms.TextBox
    Friend WithEvents txtSuppName As System.Windows.Forms.TextBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents txtBarCodeNoMatch As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txtBarcodeMatch As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtLastUpd As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtCurrentProcess As System.Windows.Forms.TextBox
    Friend WithEvents txtPartsScanned As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtStartTime As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtFinishTime As System.Windows.Forms.TextBox
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents btnReport As System.Windows.Forms.Button
    Friend WithEvents optPrice As System.Windows.Forms.RadioButton
    Friend WithEvents optCost As System.Windows.Forms.RadioButton
    Friend WithEvents optPrefSupp As System.Windows.Forms.RadioButton
    Friend WithEvents optMissing As System.Windows.Forms.RadioButton
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents txtReportStatus As System.Windows.Forms.TextBox
    Friend WithEvents chkStocked As System.Windows.Forms.CheckBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents picFenroRex As System.Windows.Forms.PictureBox
    Friend WithEvents fraOptions As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents txtStatus As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents radFromLastBatch As System.Windows.Forms.RadioButton
    Friend WithEvents radReportPeriod As System.Windows.Forms.RadioButton
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents pckToDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents pckFromDate As System.Windows.Forms.DateTimePicker
    ''' <summary>
    ''' A Windows Forms Timer raises Tick on the UI thread, so its handlers can touch the controls
    ''' without marshalling.
    ''' </summary>
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents txtPwd As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents chkSaveDX As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' ReportViewer1 comes from the Microsoft Reporting WinForms library, so that assembly must be
    ''' present at run time for the form to be created.
    ''' </summary>
    Friend WithEvents ReportViewer1 As Microsoft.Reporting.WinForms.ReportViewer
    Friend WithEvents grpAdvance As System.Windows.Forms.GroupBox
    Friend WithEvents chkUsePackSize As System.Windows.Forms.CheckBox
    Friend WithEvents chkCoreLines As System.Windows.Forms.CheckBox
    Friend WithEvents chkCurrCost As System.Windows.Forms.CheckBox
    Friend WithEvents chkDescr As System.Windows.Forms.CheckBox
    Friend WithEvents chkPriceF As System.Windows.Forms.CheckBox
    Friend WithEvents btnAssignPriceF As System.Windows.Forms.Button
    Friend WithEvents chkPrefSuppALL As System.Windows.Forms.CheckBox
    Friend WithEvents chkUpdateRefFile As System.Windows.Forms.CheckBox
    Friend WithEvents chkUpdateAltF7 As System.Windows.Forms.CheckBox
    Friend WithEvents chkBrand As System.Windows.Forms.CheckBox
    Friend WithEvents btnSendSales As System.Windows.Forms.Button
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    ''' <summary>
    ''' prgStatus sits on ToolStrip1 while toolProgress sits on StatusStrip1; they are separate
    ''' progress bars, and updating one does not move the other.
    ''' </summary>
    Friend WithEvents prgStatus As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
    Friend WithEvents RadioButton4 As System.Windows.Forms.RadioButton
    Friend WithEvents btnImportSuppliers As System.Windows.Forms.Button
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents radSubgroupOnly As System.Windows.Forms.RadioButton
    Friend WithEvents radGrpAndSubgroup As System.Windows.Forms.RadioButton
    Friend WithEvents btnImportGroups As System.Windows.Forms.Button
    Friend WithEvents txtPrefSupp As System.Windows.Forms.TextBox
    Friend WithEvents radFullSync As System.Windows.Forms.RadioButton
    Friend WithEvents radQuickSync As System.Windows.Forms.RadioButton
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents chkMatrix As System.Windows.Forms.CheckBox
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents toolProgress As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents toolStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents optCoreLines As System.Windows.Forms.RadioButton
    Friend WithEvents lblAltIP As System.Windows.Forms.ToolStripLabel
    Friend WithEvents chkORDSupp As System.Windows.Forms.CheckBox
    Friend WithEvents chkDTSSupp As System.Windows.Forms.CheckBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents lblCsgn As System.Windows.Forms.Label
    Friend WithEvents cboCsgnArea As System.Windows.Forms.ComboBox
    Friend WithEvents chkRetailCalc As System.Windows.Forms.CheckBox
    Friend WithEvents chkABCoreOnly As System.Windows.Forms.CheckBox
    Friend WithEvents chkUpdateSKU As System.Windows.Forms.CheckBox
    Friend WithEvents chkCoreGroups As System.Windows.Forms.CheckBox
    Friend WithEvents Panel5 As System.Windows.Forms.Panel
    Friend WithEvents LinkLabel2 As System.Windows.Forms.LinkLabel
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents lblUsePackSize As System.Windows.Forms.Label
    Friend WithEvents optCoreAddRem As System.Windows.Forms.RadioButton
    Friend WithEvents radCorePartMatch As System.Windows.Forms.RadioButton
    Friend WithEvents chkInitialiseSKU As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents radPrimaryPartDiff As System.Windows.Forms.RadioButton
    Friend WithEvents radCorePartDiff As System.Windows.Forms.RadioButton
    Friend WithEvents chkChangePart As System.Windows.Forms.CheckBox
    Friend WithEvents radSuperSession As System.Windows.Forms.RadioButton
    Friend WithEvents chkNotInStock As System.Windows.Forms.CheckBox
    Friend WithEvents chkInStock As System.Windows.Forms.CheckBox
    Friend WithEvents optNLA As System.Windows.Forms.RadioButton
    Friend WithEvents dtSuperseded As System.Windows.Forms.DateTimePicker
    Friend WithEvents pnlTerms As System.Windows.Forms.Panel
    Friend WithEvents btnTermsCancel As System.Windows.Forms.Button
    Friend WithEvents btnTermsUpdate As System.Windows.Forms.Button
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents chkTerms As System.Windows.Forms.CheckBox
    Friend WithEvents LinkLabel3 As System.Windows.Forms.LinkLabel
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents chkOptimise As System.Windows.Forms.CheckBox
    Friend WithEvents optSlowMoving As System.Windows.Forms.RadioButton
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents dteToCleanse As System.Windows.Forms.DateTimePicker
    Friend WithEvents optCleanse As System.Windows.Forms.RadioButton
    Friend WithEvents btnCatOrdForm As System.Windows.Forms.Button

    ''' <summary>
    ''' Starts at 0 for each new form instance; as a Long it can hold identifiers far beyond the
    ''' Integer limit.
    ''' </summary>
    Private LastUID As Long = 0

    ''' <summary>
    ''' A single instance is built with the form and shared by every method that uses it, so any
    ''' state it keeps lasts as long as the form.
    ''' </summary>
    Dim pws As New PeachOnlineServerWeb.Online

    ''' <summary>
    ''' Both DataSets are created empty with the form; being fields, whatever tables are loaded into
    ''' them persist between method calls until cleared.
    ''' </summary>
    Private ProdWebDs As New DataSet

    Private ProductDS As New DataSet

    ''' <summary>
    ''' Only a file name; it becomes a full path in PbsRef below.
    ''' </summary>
    Private db As String = "bradezaparts.mdb"
    ''' <summary>
    ''' Share.DbLocation is read once when the form is constructed, so a later change to it is not
    ''' seen by peachdb or PbsRef.
    ''' </summary>
    Private peachdb As String = Share.DbLocation
    ''' <summary>
    ''' Depends on db being declared above: VB runs field initializers in declaration order, so if
    ''' db moved below this line it would still be Nothing here and the path would end in a bare
    ''' backslash. With DbLocation set to C:\Data the result is C:\Data\bradezaparts.mdb.
    ''' </summary>
    Private PbsRef As String = Share.DbLocation & "\" & db

    Private Result As String

    Private Cnt As Integer
    ''' <summary>
    ''' Starts False for every new form.
    ''' </summary>
    Private Valid As Boolean = False
    ''' <summary>
    ''' Like peachdb, captured once at construction from Share.ServerLocation.
    ''' </summary>
    Private WebRefFileLcn As String = Share.ServerLocation

    ''' <summary>
    ''' Because this field is named Path and System.IO is imported, an unqualified Path inside this
    ''' class means this String, not the System.IO.Path class; code here must write IO.Path to reach
    ''' the latter.
    ''' </summary>
    Private Path As String = "C:\Pbsvb\AbSync"
    ''' <summary>
    ''' With no initializer it holds Date's default, midnight on 1 January of year 1, until
    ''' assigned.
    ''' </summary>
    Private dteGlobal As Date ' As Global date 
    Private RowCnt As Long ' Used to count the records in a dataset
    ''' <summary>
    ''' These counters start at zero per form instance and are Long, so totals beyond Integer's
    ''' limit of about 2.1 billion do not overflow.
    ''' </summary>
    Private matchCnt As Long = 0 ' Number of parts matched
    Private nomatchCnt As Long = 0 ' Number of parts not matched
    Private NLACnt As Long = 0 ' Number of parts not listed 
    Private pcnt As Long = 0
    Private changedCnt As Long = 0
    Private fixedCnt As Long = 0
    ''' <summary>
    ''' Long, so counts larger than an Integer can hold still fit.
    ''' </summary>
    Private RecordsToReceive As Long ' Number of Records PbsTradingDB2.dbo.pbs_info table
    ' For interfacing with other Microsoft Access Databases
    Private DBEngine As New Microsoft.Office.Interop.Access.Dao.DBEngine
    Private errorMsg As String = ""
    ''' <summary>
    ''' These DAO Database references are Nothing until opened, so any work through them must follow
    ''' opening the matching database.
    ''' </summary>
    Private BradeZaPartsDB As Access.Dao.Database
    Private PbsRefDb As Access.Dao.Database
    Private Pbsdb As Access.Dao.Database
    Private Pbodb As Access.Dao.Database

    ''' <summary>
    ''' Recordsets are also Nothing until opened, and each is created from an open Database object.
    ''' </summary>
    Private ProdRefSet As Access.Dao.Recordset
    Private ProdSet As Access.Dao.Recordset
    Private ProdAltSet As Access.Dao.Recordset
    Private RefBCSet As Access.Dao.Recordset
    Private ProdDupSet As Access.Dao.Recordset
    Private InfoSet As Access.Dao.Recordset
    Private PbsInfoSet As Access.Dao.Recordset
    Private GISet As Access.Dao.Recordset

    ' **** Added for data problem with discontinued parts 14Dec11 ******
    Private ProdDuplicates As Boolean
    Private errorMessage As String = ""
    '*********************************
    Private dbOpen As Boolean = False

    ''' <summary>
    ''' Defaults to False until set.
    ''' </summary>
    Private StartupCompleted As Boolean
    Private PrevSuppCnt As Long
    Private LastUpdatedDate As Date
    Private dsCustomerStats As New DataSet
    ''' <summary>
    ''' Stored as a Double, so whole numbers are exact only up to 2^53 (9,007,199,254,740,992);
    ''' larger identifiers lose their low digits.
    ''' </summary>
    Private CustomerUID As Double
    Private csgnActive As Boolean = False '' this variable used to trace if consignment processing is in progress
    ''' <summary>
    ''' Unlike the Long counters above, this is an Integer, so it tops out at 2,147,483,647.
    ''' </summary>
    Private changedBarcodes As Integer = 0 ' Stores the number of barcodes marked for updating
    ''' <summary>
    ''' Both flags start False for each new form.
    ''' </summary>
    Private newTermsHaveBeenRead As Boolean = False
    Private MfgOEMIndexCreated As Boolean = False
    ' Used to show additional tabs for development
    Dim devMode As Boolean = False
    ''' <summary>
    ''' Starts at 2 for every new form.
    ''' </summary>
    Private dbVersion As Integer = 2 ' This variable controls the access database used 2017-02-23 to preserve new fields

    ''' <summary>
    ''' Field initializers run after the base Form constructor and before this body. These include
    ''' the COM DBEngine, the DataSets and the Share reads. If any of them throws, for example when
    ''' the Access DAO COM class is not registered, construction fails before InitializeComponent
    ''' creates a single control.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
