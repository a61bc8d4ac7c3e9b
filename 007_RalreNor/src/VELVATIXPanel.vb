' A panel that draws its own one-pixel border, with a separate colour for each edge and a shared
' fallback colour. Each colour setter stores the value and calls Invalidate, so the next paint
' pass picks it up. OnPaint then switches off the built-in border and draws the four edges itself.
' The constructor turns on user painting with double buffering, so this code draws the lines
' without flicker.
Imports System.ComponentModel

Public Class VELVATIXPanel
    Inherits Panel

    ''' <summary>
    ''' This is the fallback for any edge whose own colour is Color.Empty, which is the value every
    ''' colour field starts with.
    ''' </summary>
    Private _BorderColor As Color
    Private _BorderColorTop As Color
    Private _BorderColorLeft As Color
    Private _BorderColorRight As Color
    Private _BorderColorBottom As Color

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    <EditorBrowsable(EditorBrowsableState.Always)>
    <Browsable(True)>
    <DefaultValue(True)>
    Property BorderColorTop As Color
        Get
            Return _BorderColorTop
        End Get
        Set
            _BorderColorTop = Value
            ' Invalidate only queues a repaint; the new colour appears when OnPaint runs later.
            Invalidate()
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    <EditorBrowsable(EditorBrowsableState.Always)>
    <Browsable(True)>
    <DefaultValue(True)>
    Property BorderColorLeft As Color
        Get
            Return _BorderColorLeft
        End Get
        Set
            _BorderColorLeft = Value
            Invalidate()
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    <EditorBrowsable(EditorBrowsableState.Always)>
    <Browsable(True)>
    <DefaultValue(True)>
    Property BorderColorRight As Color
        Get
            Return _BorderColorRight
        End Get
        Set
            _BorderColorRight = Value
            Invalidate()
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    <EditorBrowsable(EditorBrowsableState.Always)>
    <Browsable(True)>
    <DefaultValue(True)>
    Property BorderColorBottom As Color
        Get
            Return _BorderColorBottom
        End Get
        Set
            _BorderColorBottom = Value
            Invalidate()
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    <EditorBrowsable(EditorBrowsableState.Always)>
    <Browsable(True)>
    <DefaultValue(True)>
    Property BorderColor As Color
        Get
            Return _BorderColor
        End Get
        Set
            _BorderColor = Value
            Invalidate()
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    <EditorBrowsable(EditorBrowsableState.Always)>
    <Browsable(True)>
    <DefaultValue(True)>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' The built-in border would draw over or inside the custom edges. It is therefore forced
        ' off on every paint, even if a caller or the designer sets it back.
        If BorderStyle <> BorderStyle.None Then BorderStyle = BorderStyle.None
        ' Edges end at Width - 1 and Height - 1 because those are the last visible pixels; a
        ' 100-pixel-wide panel draws x from 0 to 99. Drawing order decides the corners: top-left
        ' takes the left colour, top-right the right colour, and both bottom corners the bottom
        ' colour.
        ' An edge whose own colour is unset takes BorderColor.
        Using penTop As New Pen(If(_BorderColorTop.IsEmpty, _BorderColor, _BorderColorTop)),
              penLeft As New Pen(If(_BorderColorLeft.IsEmpty, _BorderColor, _BorderColorLeft)),
              penRight As New Pen(If(_BorderColorRight.IsEmpty, _BorderColor, _BorderColorRight)),
              penBottom As New Pen(If(_BorderColorBottom.IsEmpty, _BorderColor, _BorderColorBottom))
            ' If BorderColor is also unset, the pens carry Color.Empty, whose alpha is zero, so
            ' the edges draw invisibly. The Using block disposes all four pens after each paint.
            e.Graphics.DrawLine(penTop, 0, 0, Width - 1, 0)
            e.Graphics.DrawLine(penLeft, 0, 0, 0, Height - 1)
            e.Graphics.DrawLine(penRight, Width - 1, 0, Width - 1, Height - 1)
            e.Graphics.DrawLine(penBottom, 0, Height - 1, Width - 1, Height - 1)
        End Using
    End Sub

    'Typical constructor , It is up to you how your own constructor will look
    Public Sub New()
        InitializeComponent()
        ' UserPaint hands painting to OnPaint, AllPaintingInWmPaint skips the separate background
        ' erase, and DoubleBuffer draws off-screen first. Together they cut flicker when the
        ' colour setters call Invalidate repeatedly.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.DoubleBuffer, True)
    End Sub
End Class
