' A tile-style user control that acts as one button. Clicks on the inner panel, label or image all
' raise the single VELVATIXTransactionButton_Clicked event, so a form subscribes once. MouseEnter
' on any of those three calls buttonHover, which saves the panel back color, label fore color and
' panel background image into bgColor, fgColor and bgImage before applying the hover values.
' MouseLeave calls buttonNormal, which writes the saved values back, so hover and normal must
' alternate for the restore to match. The four border colors live in fields and are drawn as
' one-pixel lines whenever the panel paints.
Imports System.ComponentModel

''' <summary>
''' A tile button: a panel filling the control holds an icon and a caption, the border lines are
''' drawn on the panel, and a click on any part raises VELVATIXTransactionButton_Clicked.
''' </summary>
Public Class VelvatixTransactionButton
    'Raise VELVATIXTransactionButtonClicked Custom Button Clicked Event
    Public Event VELVATIXTransactionButton_Clicked As EventHandler
    ''' <summary>
    ''' Normal-state snapshot shared by the hover pair: only buttonHover writes these and only
    ''' buttonNormal reads them.
    ''' </summary>
    Dim bgColor As Color
    Dim fgColor As Color
    Dim bgImage As Image

    ''' <summary>
    ''' InitializeComponent must run before anything touches btnPanel, btnLabel or btnImage, since
    ''' the designer code creates those child controls.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        ' ResizeRedraw repaints the whole control on resize, so the border lines move to the new
        ' edges instead of leaving stale pixels.
        SetStyle(ControlStyles.ResizeRedraw, True)
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.OptimizedDoubleBuffer, False)

    End Sub
    ''' <summary>
    ''' Border colors hold the default Color value until their properties are set; Panel1_Paint
    ''' builds a pen from each one on every paint.
    ''' </summary>
    Dim _bcTop, _bcLeft, _bcRight, _bcBottom As Color
    ''' <summary>
    ''' An empty _hoverBackColor means the panel keeps its current color on hover, but
    ''' _hoverForeColor is applied even if it was never set.
    ''' </summary>
    Dim _hoverBackColor, _hoverForeColor As Color
    Dim _hoverBackImage As Image

    'MAIN PANEL (User Control)
    Protected Overrides Sub OnPaintBackground(pevent As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaintBackground(pevent)
    End Sub

    ' RUN VELVATIX Button Clicked Event
    Private Sub btnPanel_Click(sender As System.Object, e As System.EventArgs) Handles btnPanel.Click
        ' Me is passed as sender so handlers see this user control, not the inner panel that was
        ' actually clicked.
        RaiseEvent VELVATIXTransactionButton_Clicked(Me, New EventArgs)
    End Sub

    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible), _
     System.ComponentModel.Browsable(True), _
     System.ComponentModel.DefaultValue(True), _
     System.ComponentModel.EditorBrowsable(EditorBrowsableState.Always)> _
    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles btnPanel.Paint

        ' Runs the user control's base paint logic with the panel's PaintEventArgs, so Paint
        ' handlers on this control receive the panel's Graphics.
        MyBase.OnPaint(e)

        ' The control's own border is forced off so the four drawn lines are the only visible
        ' edge.
        If Me.BorderStyle <> BorderStyle.None Then
            Me.BorderStyle = BorderStyle.None
        End If

        ' Using disposes all four pens after drawing. Coordinates come from the user control's
        ' size but are drawn on the panel, which lines up while the panel fills the control.
        Using pTop As New Pen(_bcTop), pLeft As New Pen(_bcLeft), pRight As New Pen(_bcRight), pBottom As New Pen(_bcBottom)
            e.Graphics.DrawLine(pTop, 0, 0, Me.Width - 1, 0)
            e.Graphics.DrawLine(pLeft, 0, 0, 0, Me.Height - 1)
            ' Width minus one is the last visible column: at Width 120 the right edge is drawn at
            ' x 119, and a line at x 120 would fall outside the panel.
            e.Graphics.DrawLine(pRight, Me.Width - 1, 0, Me.Width - 1, Me.Height - 1)
            e.Graphics.DrawLine(pBottom, 0, Me.Height - 1, Me.Width - 1, Me.Height - 1)
        End Using
    End Sub

    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible), _
   System.ComponentModel.Browsable(True), _
   System.ComponentModel.DefaultValue(True), _
   System.ComponentModel.EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property _labelFontColor() As Color
        Get
            Return btnLabel.ForeColor
        End Get
        Set(ByVal value As Color)
            ' Hover replaces this color with _hoverForeColor, and buttonNormal restores whatever
            ' was read at hover time.
            btnLabel.ForeColor = value
            Me.Invalidate()
        End Set
    End Property

    <System.ComponentModel.EditorBrowsable(EditorBrowsableState.Always), _
               System.ComponentModel.DefaultValue(True), _
               System.ComponentModel.Browsable(True), _
               System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
               Public Property _BorderColorTop() As Color
        Get
            Return _bcTop
        End Get
        Set(ByVal value As Color)
            ' Only stores the color; it takes effect the next time the panel raises Paint.
            _bcTop = value
            Me.Invalidate()
        End Set
    End Property

    <System.ComponentModel.EditorBrowsable(EditorBrowsableState.Always), _
               System.ComponentModel.DefaultValue(True), _
               System.ComponentModel.Browsable(True), _
               System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
               Public Property _BorderColorLeft() As Color
        Get
            Return _bcLeft
        End Get
        Set(ByVal value As Color)
            _bcLeft = value
            Me.Invalidate()
        End Set
    End Property
    <System.ComponentModel.EditorBrowsable(EditorBrowsableState.Always), _
               System.ComponentModel.DefaultValue(True), _
               System.ComponentModel.Browsable(True), _
               System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
               Public Property _BorderColorRight() As Color
        Get
            Return _bcRight
        End Get
        Set(ByVal value As Color)
            _bcRight = value
            Me.Invalidate()
        End Set
    End Property

    <System.ComponentModel.EditorBrowsable(EditorBrowsableState.Always), _
               System.ComponentModel.DefaultValue(True), _
               System.ComponentModel.Browsable(True), _
               System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
               Public Property _BorderColorBottom() As Color
        Get
            Return _bcBottom
        End Get
        Set(ByVal value As Color)
            _bcBottom = value
            Me.Invalidate()
        End Set
    End Property

    <System.ComponentModel.EditorBrowsable(EditorBrowsableState.Always), _
               System.ComponentModel.DefaultValue(True), _
               System.ComponentModel.Browsable(True), _
               System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
               Public Property _ButtonBackColor() As Color
        Get
            Return btnPanel.BackColor
        End Get
        Set(ByVal value As Color)
            ' A change made while the pointer is over the button is undone on leave, because
            ' buttonNormal restores the bgColor saved at hover.
            btnPanel.BackColor = value
            Me.Invalidate()
        End Set
    End Property

    <System.ComponentModel.EditorBrowsable(EditorBrowsableState.Always), _
   System.ComponentModel.DefaultValue(True), _
   System.ComponentModel.Browsable(True), _
   System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
   Public Property _ButtonHoverBackColor() As Color
        Get
            Return _hoverBackColor
        End Get
        Set(ByVal value As Color)
            ' Setting Color.Empty turns off the hover back color, because buttonHover skips empty
            ' values.
            _hoverBackColor = value
            Me.Invalidate()
        End Set
    End Property


    <System.ComponentModel.EditorBrowsable(EditorBrowsableState.Always), _
   System.ComponentModel.DefaultValue(True), _
   System.ComponentModel.Browsable(True), _
   System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
   Public Property _ButtonHoverForeColor() As Color
        Get
            Return _hoverForeColor
        End Get
        Set(ByVal value As Color)
            ' Unlike the back color, this value is not checked for empty before buttonHover
            ' applies it.
            _hoverForeColor = value
            Me.Invalidate()
        End Set
    End Property

    <System.ComponentModel.EditorBrowsable(EditorBrowsableState.Always), _
    System.ComponentModel.DefaultValue(True), _
    System.ComponentModel.Browsable(True), _
    System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    Public Property _ButtonHoverBackgroundImage() As Image
        Get
            Return _hoverBackImage
        End Get
        Set(ByVal value As Image)
            ' Nothing leaves the panel's own background image in place during hover.
            _hoverBackImage = value
            Me.Invalidate()
        End Set
    End Property

    <System.ComponentModel.EditorBrowsable(EditorBrowsableState.Always), _
    System.ComponentModel.DefaultValue(True), _
    System.ComponentModel.Browsable(True), _
    System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    Public Property _labelText() As String
        Get
            Return btnLabel.Text
        End Get
        Set(ByVal value As String)
            ' No Invalidate is needed here because the label redraws itself when its text changes.
            btnLabel.Text = value
        End Set
    End Property

    'Image of [Items]
    <System.ComponentModel.EditorBrowsable(EditorBrowsableState.Always), _
              System.ComponentModel.DefaultValue(True), _
              System.ComponentModel.Browsable(True), _
              System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
              Public Property _imageName() As Image
        Get
            Return btnImage.Image
        End Get
        Set(ByVal value As Image)
            btnImage.Image = value
        End Set
    End Property

    ' Label Font size
    <System.ComponentModel.EditorBrowsable(EditorBrowsableState.Always), _
                 System.ComponentModel.DefaultValue(True), _
                 System.ComponentModel.Browsable(True), _
                 System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
                  Public Property _labelFontSize() As Single

        Get
            ' SizeInPoints converts from whatever unit the current font uses, so the getter always
            ' reports points.
            Return btnLabel.Font.SizeInPoints
        End Get
        Set(value As Single)
            ' A new Font is built each time with Regular style, so bold or italic is lost: Arial
            ' 9pt bold set to 12 becomes Arial 12pt regular.
            btnLabel.Font = New Font(btnLabel.Font.Name, value, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
        End Set
    End Property

    ' Label Font name

    <System.ComponentModel.EditorBrowsable(EditorBrowsableState.Always), _
             System.ComponentModel.DefaultValue(True), _
             System.ComponentModel.Browsable(True), _
             System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
        Public Property _labelFontName() As String
        Get
            Return btnLabel.Font.Name
        End Get
        Set(value As String)
            ' Font.Size is in the existing font's own unit but is passed as points, so size is
            ' kept exactly only when the current font is point-based.
            btnLabel.Font = New Font(value, btnLabel.Font.Size, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
        End Set
    End Property

    'Image Size
    <System.ComponentModel.EditorBrowsable(EditorBrowsableState.Always), _
              System.ComponentModel.DefaultValue(True), _
              System.ComponentModel.Browsable(True), _
              System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
       Public Property _imageSize() As Single
        Get
            ' Only the image height is read and written; the width is left to the designer layout.
            Return btnImage.Height
        End Get
        Set(value As Single)
            ' CInt rounds halves to even, so 32.5 becomes 32 and 33.5 becomes 34.
            btnImage.Height = CInt(value)
        End Set
    End Property
    Private Sub btnPanel_MouseEnter(sender As System.Object, e As System.EventArgs) Handles btnPanel.MouseEnter
        ' Panel, label and image all call the same hover and normal methods, so the three share
        ' one saved snapshot.
        buttonHover()
    End Sub

    Private Sub btnPanel_MouseLeave(sender As System.Object, e As System.EventArgs) Handles btnPanel.MouseLeave
        buttonNormal()
    End Sub

    'LABEL
    Private Sub btnLabel_MouseEnter(sender As System.Object, e As System.EventArgs) Handles btnLabel.MouseEnter
        buttonHover()
    End Sub

    'Button on Hover
    Private Sub buttonHover()
        ' Each hover overwrites these saved values with the current ones, so a restore is only
        ' correct if buttonNormal ran since the previous hover.
        bgColor = btnPanel.BackColor
        fgColor = btnLabel.ForeColor
        bgImage = btnPanel.BackgroundImage

        ' Color.Empty means no hover back color is configured, so the panel color stays as it is.
        If Not _hoverBackColor.IsEmpty Then btnPanel.BackColor = _hoverBackColor
        btnLabel.ForeColor = _hoverForeColor
        ' The hand cursor is set on the user control itself, not on the child under the pointer.
        Me.Cursor = Cursors.Hand

        If Not IsNothing(_hoverBackImage) Then
            btnPanel.BackgroundImage = _hoverBackImage
        End If

    End Sub


    'BUTTON to Normal (original color)
    Private Sub buttonNormal()
        ' These values come from the last buttonHover call; before any hover they hold default
        ' values.
        btnPanel.BackColor = bgColor
        btnLabel.ForeColor = fgColor
        ' The cursor stays Hand after leaving as well, so it never reverts from this method.
        Me.Cursor = Cursors.Hand

        ' Restores the saved image, or clears the panel's background image when none was saved at
        ' hover.
        If Not IsNothing(bgImage) Then
            btnPanel.BackgroundImage = bgImage
        Else
            btnPanel.BackgroundImage = Nothing
        End If

    End Sub

    Private Sub btnLabel_MouseLeave(sender As Object, e As System.EventArgs) Handles btnLabel.MouseLeave
        ' Leaving the label restores the normal look, mirroring btnLabel_MouseEnter.
        buttonNormal()
    End Sub

    'IMAGE
    Private Sub btnImage_Click(sender As Object, e As System.EventArgs) Handles btnImage.Click
        'RUN VELVATIX Transaction Clicked Event
        RaiseEvent VELVATIXTransactionButton_Clicked(Me, New EventArgs)
    End Sub

    Private Sub btnImage_MouseEnter(sender As Object, e As System.EventArgs) Handles btnImage.MouseEnter
        ' Entering the icon gives the same hover look as entering the panel or label.
        buttonHover()
    End Sub

    Private Sub btnImage_MouseLeave(sender As Object, e As System.EventArgs) Handles btnImage.MouseLeave
        ' Leaving the icon restores the snapshot taken by the most recent hover.
        buttonNormal()
    End Sub

    ''' <summary>
    ''' Label clicks raise the same event with Me as sender, so a click anywhere on the tile looks
    ''' identical to subscribers.
    ''' </summary>
    Private Sub btnLabel_Click(sender As Object, e As System.EventArgs) Handles btnLabel.Click
        'RUN VELVATIX Transaction Clicked Event
        RaiseEvent VELVATIXTransactionButton_Clicked(Me, New EventArgs)
    End Sub

End Class
