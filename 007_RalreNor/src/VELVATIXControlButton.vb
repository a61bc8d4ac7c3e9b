''' <summary>
''' Builds a clickable button from a panel holding a label and an image, and turns a click on any of
''' the three into one VELVATIXControlButton_Clicked event. Moving the pointer onto any of the three
''' calls buttonHover, which saves the panel's back color and image and the label's fore color into
''' bgColor, fgColor and bgImage, then applies the hover settings. Moving it off calls buttonNormal,
''' which writes those saved values back. Border colors for each edge are kept in four fields and
''' drawn as one-pixel lines whenever the panel paints. The other public properties read and write
''' the panel, label or image control directly.
''' </summary>
Public Class VELVATIXControlButton

    ''' <summary>
    ''' Raised by clicks on the panel, the label or the image alike. Sender is always this control
    ''' and the arguments are a fresh empty EventArgs, so handlers can't tell which part was
    ''' clicked.
    ''' </summary>
    Public Event VELVATIXControlButton_Clicked As EventHandler

    ''' <summary>
    ''' Values saved by buttonHover and read back by buttonNormal. Until the first hover they hold
    ''' their defaults, Color.Empty and Nothing.
    ''' </summary>
    Private bgColor As Color
    Private fgColor As Color
    Private bgImage As Image

    ''' <summary>
    ''' Per-edge border colors drawn by the panel's paint handler. An edge that is never set stays
    ''' Color.Empty, which has zero alpha, so that edge draws invisibly.
    ''' </summary>
    Private _bcTop As Color
    Private _bcLeft As Color
    Private _bcRight As Color
    Private _bcBottom As Color

    ''' <summary>
    ''' Hover settings applied by buttonHover. An empty back color or a Nothing image is skipped
    ''' there, but the fore color is always assigned.
    ''' </summary>
    Private _hoverBackColor As Color
    Private _hoverForeColor As Color
    Private _hoverBackImage As Image


    ''' <summary>
    ''' Clicks on the panel background, the label and the image all raise the same event, so the
    ''' whole surface acts as one button.
    ''' </summary>
    Private Sub btnPanel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPanel.Click
        RaiseEvent VELVATIXControlButton_Clicked(Me, New EventArgs())
    End Sub
    ''' <summary>
    ''' Draws the four border lines over the panel after the base painting. Coordinates come from
    ''' this control's Width and Height, so the lines trace the panel's edges when the panel fills
    ''' the control. Each line is one pixel wide and ends at Width - 1 or Height - 1: on a 120 x 40
    ''' control the right line runs at x = 119 and the bottom at y = 39. Corner pixels take the
    ''' color of the line drawn later, so left beats top at (0, 0) and bottom beats both lower
    ''' corners.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible), System.ComponentModel.DefaultValue(True), System.ComponentModel.Browsable(True)> _
    Private Shadows Sub Panel1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles btnPanel.Paint

        MyBase.OnPaint(e)
        ' Keeps the control's own frame off so only the four drawn lines form the border. The If
        ' means the property is written only when it differs, not on every paint.
        If Me.BorderStyle <> Windows.Forms.BorderStyle.None Then Me.BorderStyle = BorderStyle.None
        ' draw the top line
        Using p As New Pen(_bcTop)
            e.Graphics.DrawLine(p, 0, 0, Me.Width - 1, 0)
        End Using
        ' draw the left line
        Using p As New Pen(_bcLeft)
            e.Graphics.DrawLine(p, 0, 0, 0, Me.Height - 1)
        End Using
        ' draw the right line
        Using p As New Pen(_bcRight)
            e.Graphics.DrawLine(p, Me.Width - 1, 0, Me.Width - 1, Me.Height - 1)
        End Using
        ' draw the bottom line
        Using p As New Pen(_bcBottom)
            e.Graphics.DrawLine(p, 0, Me.Height - 1, Me.Width - 1, Me.Height - 1)
        End Using

    End Sub
    ''' <summary>
    ''' Reads and writes the label's ForeColor directly. A value set while the pointer is over the
    ''' button is replaced on leave, because buttonNormal restores the color saved when the pointer
    ''' entered.
    ''' </summary>
    <System.ComponentModel.DefaultValue(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    Public Shadows Property _labelFontColor() As Color
        Get
            Return btnLabel.ForeColor
        End Get
        Set(ByVal Value As Color)
            btnLabel.ForeColor = Value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Each border setter stores the color and calls Invalidate so the next paint uses it. The
    ''' left, right and bottom properties below follow the same pattern.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    <System.ComponentModel.DefaultValue(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    Public Shadows Property _BorderColorTop() As Color

        Get
            Return _bcTop
        End Get
        Set(ByVal Value As Color)
            _bcTop = Value
            Invalidate()
        End Set

    End Property

    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    <System.ComponentModel.DefaultValue(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    Public Shadows Property _BorderColorLeft() As Color

        Get
            Return _bcLeft
        End Get
        Set(ByVal Value As Color)
            _bcLeft = Value
            Invalidate()
        End Set

    End Property

    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    <System.ComponentModel.DefaultValue(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    Public Shadows Property _BorderColorRight() As Color

        Get
            Return _bcRight
        End Get
        Set(ByVal Value As Color)
            _bcRight = Value
            Invalidate()
        End Set

    End Property

    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    <System.ComponentModel.DefaultValue(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    Public Shadows Property _BorderColorBottom() As Color

        Get
            Return _bcBottom
        End Get
        Set(ByVal Value As Color)
            _bcBottom = Value
            Invalidate()
        End Set

    End Property

    ''' <summary>
    ''' Writes the panel's BackColor directly. As with the label color, a change made while hovered
    ''' is undone by buttonNormal, which restores the color saved on entry.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    <System.ComponentModel.DefaultValue(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    Public Shadows Property _ButtonBackColor() As Color

        Get
            Return btnPanel.BackColor
        End Get
        Set(ByVal Value As Color)
            btnPanel.BackColor = Value
            Invalidate()
        End Set

    End Property


    ''' <summary>
    ''' Applied to the panel's BackColor while the pointer is over any part.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    <System.ComponentModel.DefaultValue(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    Public Shadows Property _ButtonHoverBackColor() As Color

        Get
            Return _hoverBackColor
        End Get
        Set(ByVal Value As Color)
            ' Leaving this as Color.Empty makes buttonHover keep the panel's current back color.
            _hoverBackColor = Value
            Invalidate()
        End Set

    End Property

    ''' <summary>
    ''' Unlike the hover back color, this is applied even when unset. An Empty ForeColor makes the
    ''' label fall back to the color it inherits from its parent.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    <System.ComponentModel.DefaultValue(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    Public Shadows Property _ButtonHoverForeColor() As Color

        Get
            Return _hoverForeColor
        End Get
        Set(ByVal Value As Color)
            _hoverForeColor = Value
            Invalidate()
        End Set

    End Property

    ''' <summary>
    ''' Nothing here leaves the panel's background image unchanged during hover.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    <System.ComponentModel.DefaultValue(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    Public Shadows Property _ButtonHoverBackgroundImage() As Image

        Get
            Return _hoverBackImage
        End Get
        Set(ByVal Value As Image)
            _hoverBackImage = Value
            Invalidate()
        End Set

    End Property


    ''' <summary>
    ''' Writes straight to the label. No Invalidate is needed, because the label repaints itself
    ''' when its text changes.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    <System.ComponentModel.DefaultValue(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    Public Shadows Property _labelText() As String

        Get
            Return btnLabel.Text
        End Get
        Set(ByVal Value As String)
            btnLabel.Text = Value
        End Set

    End Property

    ''' <summary>
    ''' Gets and sets btnImage's Image object directly, with no repaint request of its own.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    <System.ComponentModel.DefaultValue(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    Public Shadows Property _imageName() As Image

        Get
            Return btnImage.Image
        End Get
        Set(ByVal Value As Image)
            btnImage.Image = Value
        End Set

    End Property

    ''' <summary>
    ''' Reads the size converted to points, but the setter rebuilds the font as Regular, in point
    ''' units, with character set 0. Any bold or italic style is dropped: a 9 pt bold font set to 12
    ''' becomes 12 pt regular in the same family.
    ''' </summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    <System.ComponentModel.DefaultValue(True)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    <System.ComponentModel.Browsable(True)> _
    Public Shadows Property _labelFontSize() As Single

        Get
            Return btnLabel.Font.SizeInPoints
        End Get
        Set(ByVal Value As Single)
            btnLabel.Font = New System.Drawing.Font(btnLabel.Font.Name, Value, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Point, CType(0, Byte))
        End Set

    End Property

    ''' <summary>
    ''' Changes the family while keeping the current Size number, declared in points. The style is
    ''' reset to Regular, just as in _labelFontSize.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DefaultValue(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    Public Shadows Property _labelFontName() As String

        Get
            Return btnLabel.Font.Name
        End Get
        Set(ByVal Value As String)
            btnLabel.Font = New System.Drawing.Font(Value, btnLabel.Font.Size, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Point, CType(0, Byte))
        End Set

    End Property


    ''' <summary>
    ''' Only the image's height changes; its width stays as it is. The Single value is narrowed to
    ''' the Integer Height with banker's rounding, so 32.5 gives 32 and 33.5 gives 34.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    <System.ComponentModel.DefaultValue(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    <System.ComponentModel.Browsable(True)> _
    Public Shadows Property _imageSize() As Single

        Get
            Return btnImage.Height
        End Get
        Set(ByVal Value As Single)
            btnImage.Height = Value
        End Set

    End Property

    ''' <summary>
    ''' The panel, label and image each route MouseEnter to buttonHover and MouseLeave to
    ''' buttonNormal, so the hover look follows the pointer across all three.
    ''' </summary>
    Private Sub btnPanel_MouseEnter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPanel.MouseEnter

        buttonHover()

    End Sub


    Private Sub btnPanel_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPanel.MouseLeave

        buttonNormal()

    End Sub

    Private Sub btnLabel_MouseEnter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLabel.MouseEnter

        buttonHover()

    End Sub

    ''' <summary>
    ''' buttonNormal restores whatever this call saved. The two must therefore run in
    ''' hover-then-normal order for the saved values to be the look from before the hover.
    ''' </summary>
    Private Sub buttonHover()

        ' The panel's color is saved here, and buttonNormal writes it back to the panel's
        ' BackColor.
        bgColor = btnPanel.BackColor
        fgColor = btnLabel.ForeColor
        bgImage = btnPanel.BackgroundImage

        ' An unset (Empty) hover back color leaves the panel's back color as it is.
        If Not _hoverBackColor.IsEmpty Then btnPanel.BackColor = _hoverBackColor
        btnLabel.ForeColor = _hoverForeColor
        Me.Cursor = Cursors.Hand

        ' Likewise, a Nothing hover image keeps the panel's current background image.
        If Not IsNothing(_hoverBackImage) Then btnPanel.BackgroundImage = _hoverBackImage


    End Sub

    ''' <summary>
    ''' Puts back the panel color, label color and background image saved by the most recent
    ''' buttonHover.
    ''' </summary>
    Private Sub buttonNormal()

        btnPanel.BackColor = bgColor
        btnLabel.ForeColor = fgColor
        Me.Cursor = Cursors.Hand

        ' Both branches leave the panel showing the saved image, Nothing included. A hover image
        ' is therefore cleared when the panel had none before.
        If Not IsNothing(bgImage) Then
            btnPanel.BackgroundImage = bgImage
        Else
            btnPanel.BackgroundImage = Nothing
        End If


    End Sub
    Private Sub btnLabel_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLabel.MouseLeave

        buttonNormal()

    End Sub

    ''' <summary>
    ''' An image click raises the same event as a panel click.
    ''' </summary>
    Private Sub btnImage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnImage.Click

        RaiseEvent VELVATIXControlButton_Clicked(Me, New EventArgs())

    End Sub

    Private Sub btnImage_MouseEnter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnImage.MouseEnter

        buttonHover()

    End Sub

    Private Sub btnImage_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnImage.MouseLeave

        buttonNormal()

    End Sub

    ''' <summary>
    ''' A label click raises the same event as a panel click.
    ''' </summary>
    Private Sub btnLabel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLabel.Click

        RaiseEvent VELVATIXControlButton_Clicked(Me, New EventArgs())

    End Sub
End Class
