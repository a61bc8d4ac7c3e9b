' Plain stand-in for Microsoft.Reporting.WinForms (report viewer control and local report): called members only;
' rendering is the plain renderer in ReportCore.vb.
Imports System.IO
Imports System.Text
Imports System.Windows.Forms

Namespace Microsoft.Reporting.WinForms

    Public Enum ProcessingMode
        Local
        Remote
    End Enum

    Public Enum DisplayMode
        Normal
        PrintLayout
    End Enum

    Public Enum ZoomMode
        FullPage
        PageWidth
        Percent
    End Enum

    Public Delegate Function CreateStreamCallback(name As String, extension As String, encoding As Encoding, mimeType As String, willSeek As Boolean) As Stream

    Public Class Warning
        Public Property Code As String
        Public Property Message As String
    End Class

    Public Class ReportDataSource
        Inherits Global.Microsoft.Reporting.DataSourceCore
        Public Sub New()
        End Sub
        Public Sub New(name As String, value As Object)
            Me.Name = name
            Me.Value = value
        End Sub
    End Class

    Public Class ReportDataSourceCollection
        Inherits ObjectModel.Collection(Of ReportDataSource)
    End Class

    Public MustInherit Class Report
        Inherits Global.Microsoft.Reporting.ReportCore
    End Class

    Public Class LocalReport
        Inherits Report
        Public ReadOnly Property DataSources As New ReportDataSourceCollection

        ''' <summary>
        ''' deviceInfo is ignored here, unlike the real LocalReport.
        ''' </summary>
        Public Function Render(format As String, deviceInfo As String, ByRef mimeType As String, ByRef encoding As String, ByRef fileNameExtension As String, ByRef streams As String(), ByRef warnings As Warning()) As Byte()
            encoding = "utf-8"
            streams = New String() {}
            warnings = New Warning() {}
            Return RenderBytes(format, DataSources, mimeType, fileNameExtension)
        End Function

        Public Sub Render(format As String, deviceInfo As String, createStream As CreateStreamCallback, ByRef warnings As Warning())
            Dim mime As String = "", ext As String = ""
            Dim bytes = RenderBytes(format, DataSources, mime, ext)
            Dim s = createStream("page1", ext, Text.Encoding.UTF8, mime, False)
            s.Write(bytes, 0, bytes.Length)
            warnings = New Warning() {}
        End Sub

        ' The title and the lines the renderer writes, as the viewer shows them.
        Friend Function Lines() As List(Of String)
            Dim title As String = ""
            Dim l = RenderLines(DataSources, title)
            l.Insert(0, title)
            Return l
        End Function
    End Class

    ''' <summary>The viewer control: holds a local report and shows the renderer's lines for it as plain text.</summary>
    Public Class ReportViewer
        Inherits UserControl
        Private ReadOnly page As New TextBox With {.Multiline = True, .ReadOnly = True, .WordWrap = False, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill}
        Public ReadOnly Property LocalReport As New LocalReport
        Public Property ProcessingMode As ProcessingMode
        Public Property ZoomMode As ZoomMode
        Public Property ZoomPercent As Integer = 100
        Public Property DocumentMapWidth As Integer
        Public Property WaitControlDisplayAfter As Integer
        Public Event ReportRefresh As Global.System.ComponentModel.CancelEventHandler

        Public Sub New()
            Controls.Add(page)
        End Sub

        ''' <summary>
        ''' Empty here, whereas the real viewer switches between the normal and print-layout views.
        ''' </summary>
        Public Sub SetDisplayMode(mode As DisplayMode)
        End Sub

        ''' <summary>
        ''' The handlers' Cancel is never read, so the report is always shown, whereas the real
        ''' viewer skips the refresh when a handler cancels it.
        ''' </summary>
        Public Sub RefreshReport()
            RaiseEvent ReportRefresh(Me, New Global.System.ComponentModel.CancelEventArgs())
            Try
                page.Lines = LocalReport.Lines().ToArray()
            Catch ex As Exception
                page.Text = ex.Message
            End Try
        End Sub

        Public Sub Reset()
            _LocalReport = New LocalReport
        End Sub
    End Class

End Namespace
