' Declares the fields of a Windows Forms user control: menu, toolbar, preview and status panels,
' picture-box buttons, numbered tab panels with their labels, and a forms timer. It also holds
' report and download helpers from the imported library. These helpers are created as soon as the
' control is constructed and are declared WithEvents, so Handles clauses elsewhere in the partial
' class can react to them. The control raises one AppEvent for its host.
Imports PBSReports

Partial Public Class PeachAppCtrl
    Inherits System.Windows.Forms.UserControl

    Friend WithEvents pnlPreview As System.Windows.Forms.Panel
    Friend WithEvents pnlMenu As System.Windows.Forms.Panel
    Friend WithEvents imgPBSImport As System.Windows.Forms.PictureBox
    Friend WithEvents imgGLExport As System.Windows.Forms.PictureBox
    Friend WithEvents pnlStatus As RalreNor.PBSPanel
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents lblCPU As System.Windows.Forms.Label
    Friend WithEvents imgCloseApp As System.Windows.Forms.PictureBox
    Friend WithEvents imgControlPanel As System.Windows.Forms.PictureBox
    Friend WithEvents imgXLS As System.Windows.Forms.PictureBox
    Friend WithEvents imgPDF As System.Windows.Forms.PictureBox
    Friend WithEvents pnlToolBar As System.Windows.Forms.Panel
    Friend WithEvents imgSetup As System.Windows.Forms.PictureBox
    Friend WithEvents Panel5 As System.Windows.Forms.Panel
    ''' <summary>
    ''' Tabs are declared as numbered sets of a Panel, a close label and a title label, one through
    ''' five.
    ''' </summary>
    Friend WithEvents picTabClose5 As RalreNor.PBSLabel
    Friend WithEvents lblTab5 As RalreNor.PBSLabel
    Friend WithEvents pnlNewTab As System.Windows.Forms.Panel
    Friend WithEvents lblNewTab As RalreNor.PBSLabel
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents picTabClose4 As RalreNor.PBSLabel
    Friend WithEvents lblTab4 As RalreNor.PBSLabel
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents picTabClose3 As RalreNor.PBSLabel
    Friend WithEvents lblTab3 As RalreNor.PBSLabel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents picTabClose2 As RalreNor.PBSLabel
    Friend WithEvents lblTab2 As RalreNor.PBSLabel
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents picTabClose1 As RalreNor.PBSLabel
    Friend WithEvents lblTab1 As RalreNor.PBSLabel
    Friend WithEvents pnlWebPage1 As System.Windows.Forms.Panel
    Friend WithEvents pnlWebPage2 As System.Windows.Forms.Panel
    Friend WithEvents pnlWebPage3 As System.Windows.Forms.Panel
    Friend WithEvents pnlWebPage4 As System.Windows.Forms.Panel
    ''' <summary>
    ''' This Forms timer raises Tick on the UI thread, so its handlers may touch controls directly.
    ''' </summary>
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents pnlNewFloatingTab As System.Windows.Forms.Panel
    Friend WithEvents lblNewFloatingTab As RalreNor.PBSLabel
    Friend WithEvents pnlNewTabButtons As System.Windows.Forms.Panel

#Region "Global Vars"
    Dim WithEvents jsNetBridge As New jsBridge
    ''' <summary>
    ''' Stays Nothing until assigned elsewhere. Its Elapsed event fires on a thread-pool thread
    ''' unless SynchronizingObject is set, so handlers that update controls must marshal to the UI
    ''' thread.
    ''' </summary>
    Public WithEvents timerDownload As Timers.Timer 'used to download the rdls files on a set time
#End Region

    ''' <summary>
    ''' Carries only sender and EventArgs, so hosts get no detail beyond that.
    ''' </summary>
    Public Event AppEvent As EventHandler

    'SILENT PRINTING EVENTS
#Region " Silent Printing Events"

    ''' <summary>
    ''' Field initializers like this one run before the constructor body, so the object exists
    ''' before any control setup.
    ''' </summary>
    Dim WithEvents silentPrintRDL As New SilentPrinting    'Create a new instance of the .net report class so we can print or export to pdf from rdl files

#End Region

    Private WithEvents xlReport As New PrintXLReport

#Region "PreviewRDLasPDF"

    Private WithEvents previewPDF As New CreatePDFfromRDL

#End Region

#Region "PrintSpecialPDFReport"

    Private WithEvents previewSpecialPDF As New PrintDoc

#End Region

    'DOWNLOAD THE RDLS
#Region "Download the Rdls"
    Private WithEvents downloadFiles As New DownloadRDLs
#End Region

#Region "RDL Statement"
    Private WithEvents previewStatement As New Statements
#End Region

    Private WithEvents labelPrintRDL As New LabelPrinting    'Create a new instance of the .net report class so we can print or export to pdf from rdl files

    ''' <summary>
    ''' Built at construction like the other report helpers, so its events can be handled straight
    ''' away.
    ''' </summary>
    Private WithEvents catronlabelPrintRDL As New CartonLabels

End Class
