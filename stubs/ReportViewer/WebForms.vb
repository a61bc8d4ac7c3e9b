' Plain stand-in for Microsoft.Reporting.WebForms (report viewer web control and local report): called members only;
' rendering is the plain renderer in ReportCore.vb.
Imports System.Drawing.Printing

Namespace Microsoft.Reporting.WebForms

    Public Enum ProcessingMode
        Local
        Remote
    End Enum

    Public Class Warning
        Public Property Code As String
        Public Property Message As String
    End Class

    Public Class ReportServerException
        Inherits Exception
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

    Public Class ReportPageSettings
        Public Property PaperSize As New PaperSize("A4", 827, 1169)
        Public Property Margins As New Margins(50, 50, 50, 50)
        Public Property IsLandscape As Boolean
    End Class

    Public MustInherit Class Report
        Inherits Global.Microsoft.Reporting.ReportCore
    End Class

    Public Class LocalReport
        Inherits Report
        Implements IDisposable
        Public ReadOnly Property DataSources As New ReportDataSourceCollection

        ''' <summary>
        ''' Fixed A4 here, not the report's own page settings.
        ''' </summary>
        Public Function GetDefaultPageSettings() As ReportPageSettings
            Return New ReportPageSettings
        End Function

        ''' <summary>
        ''' deviceInfo is ignored, and encoding, streams and warnings come back as utf-8 and empty,
        ''' unlike the real LocalReport, which shapes its output by the device info.
        ''' </summary>
        Public Function Render(format As String, deviceInfo As String, ByRef mimeType As String, ByRef encoding As String, ByRef fileNameExtension As String, ByRef streams As String(), ByRef warnings As Warning()) As Byte()
            encoding = "utf-8"
            streams = New String() {}
            warnings = New Warning() {}
            Return RenderBytes(format, DataSources, mimeType, fileNameExtension)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>The viewer web control: holds a local report; renders nothing of its own into the page.</summary>
    Public Class ReportViewer
        Inherits System.Web.UI.WebControls.WebControl
        Public ReadOnly Property LocalReport As New LocalReport
        Public Property ProcessingMode As ProcessingMode
        Public Event ReportRefresh As Global.System.ComponentModel.CancelEventHandler
    End Class

End Namespace
