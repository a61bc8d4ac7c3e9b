' Panel that fills its client area with half-transparent black and adds extended window style bit
' 32 when its window is created.
Imports System.Drawing.Drawing2D

Public Class ModalPanel
    Inherits Panel


    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Overrides"


    Protected Overrides ReadOnly Property CreateParams As System.Windows.Forms.CreateParams
        Get
            Dim parameter As CreateParams = MyBase.CreateParams
            ' Or keeps the base class's extended style bits and only adds bit 32.
            parameter.ExStyle = parameter.ExStyle Or 32
            Return parameter
        End Get
    End Property

    Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
        Using brush As New SolidBrush(System.Drawing.Color.FromArgb(128, 0, 0, 0))
            e.Graphics.FillRectangle(brush, Me.ClientRectangle)
        End Using
    End Sub

    Protected Overrides Sub OnSizeChanged(e As System.EventArgs)
        MyBase.OnSizeChanged(e)
    End Sub
#End Region

End Class
