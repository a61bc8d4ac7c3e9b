''' <summary>
''' Form that refreshes its report viewer as soon as it loads.
''' </summary>
Public Class ViewRpt

    Private Sub ViewRpt_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ReportViewer1.RefreshReport()
    End Sub
End Class
