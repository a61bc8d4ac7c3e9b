' Busy overlay: a status panel kept centred on resize, a progress bar advanced by a 100 ms timer,
' and a modal panel hidden by pageReady. The constructor fixes the thread culture and DPI
' awareness before the controls are created.
Imports System.Runtime.InteropServices
Imports System.Globalization
Imports System.Threading

Public Class FloatingTab
    Public FloatingTabisActive As Boolean = False
    Public Declare Function SetProcessDPIAware Lib "user32.dll" () As Boolean


    Private parentParams As String = ""

    Public Sub New(Optional ByVal params As String = "")
        ' This call is required by the designer.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        ' Runs before InitializeComponent so the process is DPI-aware before any control exists.
        SetProcessDPIAware()
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        parentParams = params

    End Sub
    Private Sub FloatingTab_Load(sender As Object, e As EventArgs) Handles MyBase.Load


        PreventFlicker()
        timerProgressBar.Interval = 100
        timerProgressBar.Enabled = True


    End Sub
    Private Sub FloatingTab_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        CenterPanel()
    End Sub

    Private Sub PreventFlicker()
        ' this code is to avoid flickering when the control is resized.
        With Me
            .SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
            .SetStyle(ControlStyles.UserPaint, True)
            .SetStyle(ControlStyles.AllPaintingInWmPaint, True)
            .UpdateStyles()
        End With
    End Sub
    Private Sub CenterPanel()
        ' Centers the panel pnlStatus (status = fetching..."
        pnlStatus.Top = (ClientSize.Height / 2) - (pnlStatus.Height / 2)
        pnlStatus.Left = (ClientSize.Width / 2) - (pnlStatus.Width / 2)
    End Sub
    Private Sub timerProgressBar_Tick(sender As Object, e As EventArgs) Handles timerProgressBar.Tick
        ' Advances 20 per tick until within 20 of Maximum, then 1; with Maximum 100 the bar goes
        ' 20, 40, 60, 80, then 81 up to 100, where Increment stops.
        If prgStatus.Value >= prgStatus.Maximum - 20 Then
            prgStatus.Increment(1)
        Else
            prgStatus.Increment(20)
        End If
        Application.DoEvents()
    End Sub

    Public Sub pageReady()
        Try

            ' Invoke runs both steps on the UI thread, so pageReady may be called from another
            ' thread; any exception is caught and ignored.
            Invoke(New Action(AddressOf stopProgressBarTimer))
            Invoke(New Action(AddressOf closeModalPanel))

        Catch ex As Exception
            Dim msg As String = ex.Message()
        End Try
    End Sub
    Private Sub stopProgressBarTimer()
        timerProgressBar.Enabled = False
    End Sub
    Private Sub closeModalPanel()
        pnlModal.Visible = False
    End Sub
End Class
