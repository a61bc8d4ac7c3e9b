' Extends a Label with four separately colored one-pixel border lines, drawn after the label's
' normal painting, and re-raises its Click as VELVATIXLabel_Clicked. Each border setter calls
' Invalidate so OnPaint redraws with the new color. The underscore-named string properties and
' _DisplayOnly only store and return their values in this class; nothing here reads them to change
' drawing or behavior.
Imports System.ComponentModel
Imports System.Drawing.Color

Partial Public Class VELVATIXLabel
    Inherits Label

    ''' <summary>
    ''' Raised on every Click of the label, with this label as sender and a fresh empty EventArgs.
    ''' </summary>
    Public Event VELVATIXLabel_Clicked As EventHandler

    ''' <summary>
    ''' Backing stores for the underscore-named properties below. Each starts as Nothing until
    ''' assigned.
    ''' </summary>
    Dim dataFormat As String
    Dim dataTag As String
    Dim nextControl As String
    Dim previousControl As String
    Dim dataValue As String
    Dim dataField As String
    Dim canEdit As Boolean = True
    ''' <summary>
    ''' Backing value for _DisplayOnly; starts True.
    ''' </summary>
    Dim _boolOverallStatus As Boolean = True
    ' this is the area that the control colors will be stored. 
    ' the painting event will be fired off when it happens

    Private _BorderColor As Color
    ''' <summary>
    ''' Edge colors read by OnPaint. An edge that is never set is Color.Empty, whose zero alpha
    ''' makes that line invisible.
    ''' </summary>
    Private _BorderColorTop As Color
    Private _BorderColorLeft As Color
    Private _BorderColorRight As Color
    Private _BorderColorBottom As Color

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()


    End Sub

    ''' <summary>
    ''' Forwards the base Click to the custom event so subscribers get this label as sender.
    ''' </summary>
    Private Sub VELVATIXLabel_Click(sender As Object, e As EventArgs) Handles MyBase.Click

        RaiseEvent VELVATIXLabel_Clicked(Me, New EventArgs())

    End Sub
    ''' <summary>
    ''' Only forwards to the base property. The attributes decide how designers list and serialize
    ''' it.
    ''' </summary>
    <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible), EditorBrowsable(EditorBrowsableState.Always), DefaultValue(True)> _
    Public Overrides Property AutoSize As Boolean
        Get
            Return MyBase.AutoSize
        End Get
        Set(value As Boolean)
            MyBase.AutoSize = value
        End Set
    End Property


    ''' <summary>
    ''' Stores the top edge color and calls Invalidate so OnPaint draws it. The left, right and
    ''' bottom properties work the same way for their edges.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always), System.ComponentModel.Browsable(True), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible), System.ComponentModel.DefaultValue(True)> _
    Public Property BorderColorTop() As Color

        Get
            Return _BorderColorTop
        End Get
        Set(ByVal Value As Color)
            _BorderColorTop = Value
            Invalidate()
        End Set
    End Property
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always), System.ComponentModel.Browsable(True), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible), System.ComponentModel.DefaultValue(True)> _
    Public Property BorderColorLeft() As Color

        Get
            Return _BorderColorLeft
        End Get
        Set(ByVal Value As Color)
            _BorderColorLeft = Value
            Invalidate()
        End Set
    End Property


    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always), System.ComponentModel.Browsable(True), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible), System.ComponentModel.DefaultValue(True)> _
    Public Property BorderColorRight() As Color

        Get
            Return _BorderColorRight
        End Get
        Set(ByVal Value As Color)
            _BorderColorRight = Value
            Invalidate()
        End Set
    End Property

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always), System.ComponentModel.Browsable(True), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible), System.ComponentModel.DefaultValue(True)> _
    Public Property BorderColorBottom() As Color

        Get
            Return _BorderColorBottom
        End Get
        Set(ByVal Value As Color)
            _BorderColorBottom = Value
            Invalidate()
        End Set
    End Property


    ''' <summary>
    ''' Stores the flag without repainting or raising any event.
    ''' </summary>
    Public Overloads Property _DisplayOnly() As Boolean
        Get
            Return _boolOverallStatus
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _boolOverallStatus Then

                _boolOverallStatus = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' This and the following properties store strings with no checks or side effects; Nothing and
    ''' empty strings are kept as given.
    ''' </summary>
    <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible), EditorBrowsable(EditorBrowsableState.Always), DefaultValue(True)> _
    Public Property _DataFormat() As String
        Get
            Return Me.dataFormat
        End Get
        Set(ByVal Value As String)
            Me.dataFormat = Value
        End Set
    End Property


    <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible), EditorBrowsable(EditorBrowsableState.Always), DefaultValue(True)> _
    Public Property _DataField() As String
        Get
            Return Me.dataField
        End Get
        Set(ByVal Value As String)
            Me.dataField = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible), EditorBrowsable(EditorBrowsableState.Always), DefaultValue(True)> _
       Public Property _DataTag() As String

        Get
            Return Me.dataTag
        End Get
        Set(ByVal Value As String)
            Me.dataTag = Value
        End Set

    End Property

    <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible), EditorBrowsable(EditorBrowsableState.Always), DefaultValue(True)> _
    Public Property _NextControl() As String
        Get
            Return Me.nextControl
        End Get
        Set(ByVal Value As String)
            Me.nextControl = Value
        End Set
    End Property

    <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible), EditorBrowsable(EditorBrowsableState.Always), DefaultValue(True)> _
    Public Property _PreviousControl() As String
        Get
            Return Me.previousControl
        End Get
        Set(ByVal Value As String)
            Me.previousControl = Value
        End Set
    End Property

    <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible), EditorBrowsable(EditorBrowsableState.Always), DefaultValue(True)> _
  Public Property _DataValue() As String
        Get
            Return Me.dataValue
        End Get
        Set(ByVal Value As String)
            Me.dataValue = Value
        End Set
    End Property


    ''' <summary>
    ''' The base label draws its background and text first, so the border lines land on top. Each
    ''' line is one pixel wide and stops at Width - 1 or Height - 1: a 100 x 20 label gets its right
    ''' line at x = 99 and its bottom at y = 19. Corner pixels take the color of the line drawn
    ''' later, so left beats top at (0, 0) and bottom beats left and right at the lower corners.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        MyBase.OnPaint(e)

        ' draw the top line
        Using p As New Pen(_BorderColorTop)
            e.Graphics.DrawLine(p, 0, 0, Me.Width - 1, 0)
        End Using
        ' draw the left line
        Using p As New Pen(_BorderColorLeft)
            e.Graphics.DrawLine(p, 0, 0, 0, Me.Height - 1)
        End Using
        ' draw the right line
        Using p As New Pen(_BorderColorRight)
            e.Graphics.DrawLine(p, Me.Width - 1, 0, Me.Width - 1, Me.Height - 1)
        End Using
        ' draw the bottom line
        Using p As New Pen(_BorderColorBottom)
            e.Graphics.DrawLine(p, 0, Me.Height - 1, Me.Width - 1, Me.Height - 1)
        End Using


    End Sub


End Class
