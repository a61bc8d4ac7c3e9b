''' <summary>
''' A custom check box user control built from a picture box, which shows a checked or unchecked
''' image, and a label, with its own checked state. A click on either part flips the state based on
''' the picture's Tag, swaps in the matching image from the project resources and raises
''' VELVATIXCheckBox_Clicked. DisplayOnly and the shadowed Enabled both block those clicks. The
''' label's text, font and colour are exposed as designer properties that forward to the label,
''' while _DataField and _DataValue are values stored for callers that nothing in this class reads.
''' Clicks decide from the Tag string but Checked returns _checked, so the two must always be
''' changed together.
''' </summary>
Public Class VELVATIXCheckBox

    ''' <summary>
    ''' Raised only after a click has already flipped the state, so handlers reading Checked see the
    ''' new value.
    ''' </summary>
    Public Event VELVATIXCheckBox_Clicked As System.EventHandler

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    <System.ComponentModel.DefaultValue(True)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    Public Property _labelText As String
        Get
            Return chkLabel.Text
        End Get
        Set(ByVal Value As String)
            chkLabel.Text = Value
        End Set
    End Property

    Private dataField As String
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    <System.ComponentModel.DefaultValue(True)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    Public Property _DataField As String
        Get
            Return dataField
        End Get
        Set(ByVal Value As String)
            dataField = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    <System.ComponentModel.DefaultValue(True)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    Public Property _labelFontSize As Single
        Get
            ' Reports the size in points, the same unit the setter uses when it builds the font.
            Return chkLabel.Font.SizeInPoints
        End Get
        Set(ByVal Value As Single)
            ' A Font cannot be changed in place, so a new one is built from the current name and
            ' the requested size. The style is forced to Regular, so setting 12 on a bold 9 pt
            ' font gives a regular 12 pt font.
            chkLabel.Font = New Font(chkLabel.Font.Name, Value, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
        End Set
    End Property

    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    <System.ComponentModel.DefaultValue(True)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    Public Property _labelFontName As String
        Get
            Return chkLabel.Font.Name
        End Get
        Set(ByVal Value As String)
            ' Keeps the current Size but, like the size setter, resets the style to Regular.
            chkLabel.Font = New Font(Value, chkLabel.Font.Size, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
        End Set
    End Property

    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    <System.ComponentModel.DefaultValue(True)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    Public Property _labelForeColor As Color
        Get
            Return chkLabel.ForeColor
        End Get
        Set(ByVal Value As Color)
            chkLabel.ForeColor = Value
        End Set
    End Property

    ''' <summary>
    ''' True means chkPic shows the checked19 image and carries the Tag "checked"; False means
    ''' unchecked19 and "unchecked".
    ''' </summary>
    Private _checked As Boolean
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    <System.ComponentModel.DefaultValue(True)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    Public Property Checked As Boolean
        Get
            Return _checked
        End Get
        Set(ByVal Value As Boolean)
            ' Setting Checked in code never raises VELVATIXCheckBox_Clicked; only a user click
            ' does.
            _checked = Value
            ' Writes the same image and Tag pair as the click handlers, so the next click reads a
            ' Tag that matches this state.
            If _checked Then
                chkPic.Image = My.Resources.ResourceManager.GetObject("checked19")
                chkPic.Tag = "checked"
            Else
                chkPic.Image = My.Resources.ResourceManager.GetObject("unchecked19")
                chkPic.Tag = "unchecked"
            End If
            Me.Invalidate()
        End Set
    End Property

    Private dataValue As Boolean
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    <System.ComponentModel.DefaultValue(True)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    Public Property _DataValue As Boolean
        Get
            Return dataValue
        End Get
        Set(ByVal Value As Boolean)
            dataValue = Value
        End Set
    End Property

    ''' <summary>
    ''' Toggles from the Tag rather than from _checked. Before anything sets the Tag it is Nothing,
    ''' which VB compares as an empty string, so it is not equal to "checked" and the first click
    ''' checks the box.
    ''' </summary>
    Private Sub PictureBox1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkPic.Click
        ' Clicks do nothing while DisplayOnly is True or Enabled is False, but code can still
        ' change the state through Checked.
        If _displayOnly Or Not _Enabled Then Exit Sub
        If chkPic.Tag <> "checked" Then
            chkPic.Image = My.Resources.ResourceManager.GetObject("checked19")
            chkPic.Tag = "checked"
            _checked = True
        Else
            chkPic.Image = My.Resources.ResourceManager.GetObject("unchecked19")
            chkPic.Tag = "unchecked"
            _checked = False
        End If
        RaiseEvent VELVATIXCheckBox_Clicked(Me, New System.EventArgs)
    End Sub

    ''' <summary>
    ''' Repeats the picture's click logic so that clicking the caption toggles the box too. A change
    ''' to one handler needs the same change in the other.
    ''' </summary>
    Private Sub chkLabel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkLabel.Click
        If _displayOnly Or Not _Enabled Then Exit Sub
        If chkPic.Tag <> "checked" Then
            chkPic.Image = My.Resources.ResourceManager.GetObject("checked19")
            chkPic.Tag = "checked"
            _checked = True
        Else
            chkPic.Image = My.Resources.ResourceManager.GetObject("unchecked19")
            chkPic.Tag = "unchecked"
            _checked = False
        End If
        RaiseEvent VELVATIXCheckBox_Clicked(Me, New System.EventArgs)
    End Sub

    Private Sub chkLabel_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkLabel.MouseEnter
        ' The hand cursor is set on the whole control and reset when the pointer leaves the label
        ' or the picture.
        Me.Cursor = Cursors.Hand
    End Sub

    Private Sub chkLabel_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkLabel.MouseLeave
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Makes the picture as wide as the control is tall minus 4 and keeps its height; a control 23
    ''' high gives a picture 19 wide. This runs once, at load.
    ''' </summary>
    Private Sub VELVATIXCheckBox_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sz As New Size
        ' Size is a structure, so it is copied, changed and assigned back as a whole.
        sz = chkPic.Size
        sz.Width = Me.Height - 4
        chkPic.Size = sz
    End Sub

    Private Sub chkPic_MouseEnter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkPic.MouseEnter
        Me.Cursor = Cursors.Hand
    End Sub

    Private Sub chkPic_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkPic.MouseLeave
        Me.Cursor = Cursors.Default
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)

        ' Clears the border on every repaint, so a BorderStyle set in the designer or in code only
        ' lasts until the next paint.
        If Me.BorderStyle <> Windows.Forms.BorderStyle.None Then
            Me.BorderStyle = Windows.Forms.BorderStyle.None
        End If

        Dim DrawBorders As Boolean = True

    End Sub

    Private Sub VELVATIXCheckBox_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
    End Sub

    Private Sub VELVATIXCheckBox_SizeChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
    End Sub

    Private _displayOnly As Boolean = False
    Public Property DisplayOnly() As Boolean
        Get
            Return _displayOnly
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _displayOnly Then
                _displayOnly = Value
            End If
        End Set
    End Property

    Private _Enabled As Boolean = True
    ''' <summary>
    ''' Shadows hides the base Enabled, so the underlying control stays enabled and only clicks are
    ''' blocked and the label greyed. Code that reaches this control through a Control-typed
    ''' reference uses the base property instead.
    ''' </summary>
    Public Shadows Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _Enabled Then
                _Enabled = Value
                ' Re-enabling sets the label to Black rather than the earlier colour, so a colour
                ' set through _labelForeColor is replaced whenever Enabled changes.
                If Not Value Then
                    chkLabel.ForeColor = Color.Gray
                Else
                    chkLabel.ForeColor = Color.Black
                End If
            End If
        End Set
    End Property
End Class
