' A form that fills a report viewer with a local report and its data, and that can render the same
' report into in-memory EMF pages for printing. generateReport reads the settings array, gets a
' DataSet from GenRpt, finds the report file and hands both to previewReport, which binds each
' table by name. CreateMemoryStream renders pages through the CreateStream callback into
' m_streams. PrintPage then draws one stream per call, so rendering must come before printing.
' Option Compare Text makes every string comparison here case-insensitive, including the page-type
' and "!" checks.
Option Compare Text
Imports System.Drawing.Imaging
Imports FentaZa

Partial Public Class PrintReport
    ''' <summary>
    ''' Supplies the DataSet that generateReport previews.
    ''' </summary>
    Dim GenRpt As New FentaZa.GenerateReport

    Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub
    Dim prs As New FentaZa.PeachReportService
    Public Property PrinterResolution() As Drawing.Printing.PrinterResolution
        Get
            Return m_PrinterResolution
        End Get
        Set(ByVal Value As Drawing.Printing.PrinterResolution)
            m_PrinterResolution = Value
        End Set
    End Property
    Private m_PrinterResolution As Drawing.Printing.PrinterResolution

    Private Sub PrintReport_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
    End Sub

    ''' <summary>
    ''' Refreshes the viewer on load so it draws whatever report and data sources it already holds.
    ''' </summary>
    Private Sub PrintDoc_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ReportViewer1.RefreshReport()
    End Sub
    ''' <summary>
    ''' Reads slots 1 to 9 of jsString and ignores slot 0, so an array shorter than ten items raises
    ''' an index exception. Slot 4 is converted to Integer and slots 7 and 8 to Boolean, so text
    ''' that cannot convert raises a cast exception.
    ''' </summary>
    Public Sub generateReport(ByVal jsString As String())
        Dim pOvr As String
        Dim ds As New DataSet

        Dim GRSettingsString As String
        Dim reportFileName As String = ""
        Dim rptFullPath As String
        Dim nStudioId As Integer
        Dim sReportUrl As String
        Dim sPsf As String
        Dim bSelectAll As Boolean
        Dim bCurrentRow As Boolean
        Dim sNav As String
        Dim sTitleC As String = ""
        Dim tbl As String()
        GRSettingsString = ""
        nStudioId = 0
        pOvr = ""
        sReportUrl = ""
        sPsf = ""
        bSelectAll = False
        bCurrentRow = False
        sNav = ""
        Dim sTitle As String = ""
        tbl = jsString
        reportFileName = tbl.GetValue(1)
        sTitleC = tbl.GetValue(2)
        ' Maps the backtick and caret back to "<" and "&", so "A `b^ c" becomes "A <b& c".
        sTitleC = sTitleC.Replace("`", "<").Replace("^", "&")
        pOvr = tbl.GetValue(3)
        nStudioId = tbl.GetValue(4)
        sReportUrl = tbl.GetValue(5)
        sPsf = tbl.GetValue(6)
        bSelectAll = tbl.GetValue(7)
        bCurrentRow = tbl.GetValue(8)
        sNav = tbl.GetValue(9)
        ' The full store-folder path is passed only when the file exists there; otherwise the bare
        ' name is passed. sTitle is passed as an empty string.
        ds = GenRpt.qryDataset(False, If(IO.File.Exists(GlobalSettings.storeFolder & "\" & reportFileName), GlobalSettings.storeFolder & "\" & reportFileName, reportFileName), sTitleC, pOvr, nStudioId, sReportUrl, sPsf, bSelectAll, bCurrentRow, sNav, sTitle)

        ' A DataSetName that begins with "!" carries a message, which is shown as it is.
        If Mid(ds.DataSetName, 1, 1) = "!" Then
            MsgBox(ds.DataSetName, MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        If ds.Tables.Count = 0 Then
            MsgBox("No tables in Dataset...", MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        rptFullPath = ""

        ' The query has already run, so the report file is searched for after the data is fetched.
        ' The store folder is checked before the fixed folder.
        If IO.File.Exists(GlobalSettings.storeFolder & "\" & reportFileName) Then
            rptFullPath = GlobalSettings.storeFolder & "\" & reportFileName
        ElseIf IO.File.Exists("C:\Pbsvb\PeachOnline\Reports\" & reportFileName) Then
            rptFullPath = "C:\Pbsvb\PeachOnline\Reports\" & reportFileName
        Else
            MsgBox("Cannot find: " & reportFileName, MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        previewReport(ds, rptFullPath)
    End Sub

    Public Sub previewReport(ByVal ds As DataSet, ByVal reportFileName As String)

        ' Clearing first keeps data sources from an earlier call from piling up on the viewer.
        ReportViewer1.LocalReport.DataSources.Clear()
        ReportViewer1.LocalReport.ReportPath = reportFileName
        ReportViewer1.ProcessingMode = Microsoft.Reporting.WinForms.ProcessingMode.Local
        ReportViewer1.SetDisplayMode(Microsoft.Reporting.WinForms.DisplayMode.PrintLayout)
        ReportViewer1.ZoomMode = Microsoft.Reporting.WinForms.ZoomMode.Percent
        Dim x As String
        Dim dtt As DataTable = New DataTable()
        ' Each table is registered under its own TableName, which has to match a dataset name in
        ' the report definition.
        For i As Integer = 0 To ds.Tables.Count - 1 Step 1
            x = ds.Tables(i).TableName()
            dtt = ds.Tables(i)
            ReportViewer1.LocalReport.DataSources.Add(New Microsoft.Reporting.WinForms.ReportDataSource(x, dtt))
        Next
        ReportViewer1.RefreshReport()

    End Sub

    ''' <summary>
    ''' Page size is in inches, and Landscape swaps the width and height used for Portrait. Any
    ''' other strPageType leaves deviceInfo empty. resX and resY default to 0 and are written into
    ''' PrintDpiX and PrintDpiY.
    ''' </summary>
    Public Sub CreateMemoryStream(ByVal report As Microsoft.Reporting.WinForms.LocalReport)
        Dim deviceInfo As String = ""
        Dim dpiX As Integer = 96
        Dim dpiY As Integer = 96


        If strPageType = "Portrait" Then
            deviceInfo = _
                "<DeviceInfo>" & _
                " <OutputFormat>EMF</OutputFormat>" & _
                " <PageWidth>8.60in</PageWidth>" & _
                " <PageHeight>11.69in</PageHeight>" & _
                " <MarginTop>0in</MarginTop>" & _
                " <MarginBottom>0.3in</MarginBottom>" & _
                " <MarginRight>0in</MarginRight>" & _
                " <MarginLeft>0in</MarginLeft>" & _
                " <PrintDpiX>" & resX & "</PrintDpiX>" & _
                " <PrintDpiY>" & resY & "</PrintDpiY>" & _
                " <DpiX>" & dpiX & "</DpiX>" & _
                " <DpiY>" & dpiY & "</DpiY>" & _
                "</DeviceInfo>"
        ElseIf strPageType = "Landscape" Then
            deviceInfo = _
                "<DeviceInfo>" & _
                " <OutputFormat>EMF</OutputFormat>" & _
                " <PageWidth>11.69in</PageWidth>" & _
                " <PageHeight>8.60in</PageHeight>" & _
                " <MarginTop>0in</MarginTop>" & _
                " <MarginBottom>0.3in</MarginBottom>" & _
                " <MarginRight>0in</MarginRight>" & _
                " <MarginLeft>0in</MarginLeft>" & _
                " <PrintDpiX>" & resX & "</PrintDpiX>" & _
                " <PrintDpiY>" & resY & "</PrintDpiY>" & _
                " <DpiX>" & dpiX & "</DpiX>" & _
                " <DpiY>" & dpiY & "</DpiY>" & _
                "</DeviceInfo>"
        End If

        Dim warnings As Microsoft.Reporting.WinForms.Warning() = Nothing
        ' A new list on each call drops the pages from the previous render.
        m_streams = New List(Of IO.Stream)()
        Try
            ' Render calls CreateStream once for each page. If rendering fails, the error is shown
            ' in a message box and any streams already made stay in the list.
            report.Render("Image", deviceInfo, AddressOf CreateStream, warnings)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        ' Rewinds each stream so that Metafile reads the page from its first byte.
        For Each stream As IO.Stream In m_streams
            stream.Position = 0
        Next
    End Sub

    Private m_currentPageIndex As Integer
    Private m_streams As IList(Of IO.Stream)

    ''' <summary>
    ''' VB relaxed delegate conversion lets this parameterless function serve as Render's stream
    ''' callback.
    ''' </summary>
    Public Function CreateStream() As IO.Stream
        Dim stream As New IO.MemoryStream()
        m_streams.Add(stream)
        Return stream
    End Function

    ''' <summary>
    ''' Draws the current page stretched to the full page bounds and then advances the index. With
    ''' three streams, the index goes 0→1, 1→2 and 2→3, and HasMorePages becomes false after the
    ''' third page.
    ''' </summary>
    Public Sub PrintPage(ByVal sender As Object, ByVal ev As System.Drawing.Printing.PrintPageEventArgs)
        Dim pageImage As New Metafile(m_streams(m_currentPageIndex))
        ' A scale of 1 on both axes leaves the drawing unscaled.
        ev.Graphics.ScaleTransform(1, 1)
        ev.Graphics.DrawImage(pageImage, ev.PageBounds)
        pageImage.Dispose()
        m_currentPageIndex = m_currentPageIndex + 1
        ev.HasMorePages = (m_currentPageIndex < m_streams.Count)
    End Sub

    ''' <summary>
    ''' The default is Landscape, and no shown code changes it.
    ''' </summary>
    Dim strPageType As String = "Landscape"
    Dim resX As Integer = 0
    Dim resY As Integer = 0

End Class
