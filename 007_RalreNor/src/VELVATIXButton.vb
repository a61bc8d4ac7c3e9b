' User control acting as one button built from an image, a label and a panel. Its designer-visible
' properties read and write the image and the label's text and font on those children. Entering
' the image or label saves the current colors and shows black on light blue until leaving restores
' them. A click on any of the three children is raised as one VELVATIXButton_Clicked event.
Imports System.ComponentModel
Imports System.Reflection

'NOTE: In order for the Windows Form Designer to properly recognize the control, a reference to the assembly containing the control's class must already exist within the toolbox or the form to which the control is added.
Public Class VELVATIXButton
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' DoubleBuffered is protected, so it is set to True through reflection on the runtime
        ' type, with NonPublic and Instance binding flags so the non-public property is found.
        Me.[GetType]().InvokeMember("DoubleBuffered", BindingFlags.SetProperty Or BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, Me, New Object() {True})

    End Sub

    <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible), DefaultValue(True), EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property _labelText() As String
        Get
            Return Me.btnLabel.Text
        End Get
        Set(value As String)
            Me.btnLabel.Text = value
        End Set
    End Property

    <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible), DefaultValue(True), EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property _imageName() As Image
        Get
            Return Me.btnImage.Image
        End Get
        Set(value As Image)
            Me.btnImage.Image = value
        End Set
    End Property

    <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible), DefaultValue(True), EditorBrowsable(EditorBrowsableState.Always)> _
    Public Property _labelFontSize() As Single
        Get
            Return Me.btnLabel.Font.SizeInPoints
        End Get
        Set(value As Single)
            ' Font is immutable, so a new one is built from the current family and the given point
            ' size with the style always Regular; setting 12 on a bold 10-point font gives a
            ' 12-point Regular one.
            Me.btnLabel.Font = New System.Drawing.Font(Me.btnLabel.Font.Name, value, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        End Set
    End Property

    <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible), DefaultValue(True), EditorBrowsable(EditorBrowsableState.Always)> _
       Public Property _labelFontName() As String
        Get
            Return Me.btnLabel.Font.Name
        End Get
        Set(value As String)
            ' Keeps the current size and likewise resets the style to Regular.
            Me.btnLabel.Font = New System.Drawing.Font(value, Me.btnLabel.Font.Size, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        End Set
    End Property

    <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible), DefaultValue(True), EditorBrowsable(EditorBrowsableState.Always)> _
     Public Property _imageSize() As Single
        Get
            Return Me.btnImage.Height
        End Get
        Set(value As Single)
            ' Only the height is set; CInt rounds half to even, so 24.5 becomes 24 and 25.5
            ' becomes 26.
            Me.btnImage.Height = CInt(value)
        End Set
    End Property
    ''' <summary>
    ''' Saved by buttonHover and restored by buttonNormal; an enter followed by another enter
    ''' without a leave would save the hover colors themselves.
    ''' </summary>
    Dim bgColor As Color
    Dim fgColor As Color
    Private Sub buttonHover()
        bgColor = Me.BackColor
        fgColor = Me.ForeColor

        Me.BackColor = Color.LightBlue
        Me.ForeColor = Color.Black
    End Sub
    Private Sub buttonNormal()
        Me.BackColor = bgColor
        Me.ForeColor = fgColor
    End Sub

    Private Sub btnImage_MouseEnter(sender As Object, e As EventArgs) Handles btnImage.MouseEnter
        buttonHover()
    End Sub

    Private Sub btnImage_MouseLeave(sender As Object, e As EventArgs) Handles btnImage.MouseLeave
        buttonNormal()
    End Sub

    Private Sub btnLabel_MouseEnter(sender As Object, e As EventArgs) Handles btnLabel.MouseEnter
        buttonHover()
        btnLabel.Text = btnLabel.Text

    End Sub

    Private Sub btnLabel_MouseLeave(sender As Object, e As EventArgs) Handles btnLabel.MouseLeave
        buttonNormal()
    End Sub

    ''' <summary>
    ''' Always raised with the control as sender and empty EventArgs, so handlers cannot tell which
    ''' child was clicked.
    ''' </summary>
    Public Event VELVATIXButton_Clicked As EventHandler
    Private Sub btnImage_Click(sender As Object, e As EventArgs) Handles btnImage.Click
        RaiseEvent VELVATIXButton_Clicked(Me, New EventArgs)

    End Sub

    ''' <summary>
    ''' The panel forwards clicks but has no enter or leave handlers, so hovering over it alone does
    ''' not change colors.
    ''' </summary>
    Private Sub btnPanel_Click(sender As Object, e As EventArgs) Handles btnPanel.Click
         RaiseEvent VELVATIXButton_Clicked(Me, New EventArgs)
    End Sub


    Private Sub btnPanel_Paint(sender As Object, e As PaintEventArgs) Handles btnPanel.Paint

    End Sub

    Private Sub btnLabel_Click(sender As Object, e As EventArgs) Handles btnLabel.Click
        RaiseEvent VELVATIXButton_Clicked(Me, New EventArgs)
    End Sub
End Class
