' A composite user control that exposes its inner label's text and font, and its inner picture's
' image and height, as designer-visible properties. It also gives the whole control a light-blue
' hover highlight. The label and the image share one pair of saved colours. Whichever one the
' mouse enters records the control's current back and fore colours, and its leave handler puts
' them back.
Imports System.ComponentModel

Public Class VELVATIXMenuBtn
    Inherits System.Windows.Forms.UserControl

    Private bgColor As Color
    Private fgColor As Color
    <Browsable(True),
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible),
    EditorBrowsable(EditorBrowsableState.Always),
    DefaultValue(True)>
    Public Property labelText As String
        Get
            Return btnLabel.Text
        End Get
        Set(value As String)
            btnLabel.Text = value
        End Set
    End Property
    <Browsable(True),
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible),
    EditorBrowsable(EditorBrowsableState.Always),
    DefaultValue(True)>
    Public Property imageName As Image
        Get
            Return btnImage.Image
        End Get
        Set(value As Image)
            btnImage.Image = value
        End Set
    End Property
    <Browsable(True),
DesignerSerializationVisibility(DesignerSerializationVisibility.Visible),
EditorBrowsable(EditorBrowsableState.Always),
DefaultValue(True)>
    Public Property labelFontSize As Single
        Get
            Return btnLabel.Font.SizeInPoints
        End Get
        Set(value As Single)
            ' A Font cannot be changed in place, so a new one is built from the current name and
            ' the requested point size. The style is always Regular, so any bold or italic on the
            ' label is lost.
            btnLabel.Font = New Font(btnLabel.Font.Name, value, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
        End Set
    End Property
    <Browsable(True),
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible),
EditorBrowsable(EditorBrowsableState.Always),
    DefaultValue(True)>
    Public Property labelFontName As String
        Get
            Return btnLabel.Font.Name
        End Get
        Set(value As String)
            ' Keeps the current size but, like the size setter, resets the style to Regular.
            btnLabel.Font = New Font(value, btnLabel.Font.Size, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
        End Set
    End Property
    <Browsable(True),
DesignerSerializationVisibility(DesignerSerializationVisibility.Visible),
EditorBrowsable(EditorBrowsableState.Always),
DefaultValue(True)>
    Public Property imageSize As Single
        Get
            Return btnImage.Height
        End Get
        Set(value As Single)
            ' CInt rounds to the nearest whole number and sends halves to the even one, so 24.5
            ' gives 24 and 25.5 gives 26. Only the height changes; the width stays as it was.
            btnImage.Height = CInt(value)
        End Set
    End Property

    Private Sub btnLabel_MouseEnter(sender As Object, e As EventArgs) Handles btnLabel.MouseEnter
        ' The colours are saved here, before the highlight overwrites them, so that the matching
        ' leave handler can restore them.
        bgColor = Me.BackColor
        fgColor = Me.ForeColor

        Me.BackColor = Color.LightBlue
        Me.ForeColor = Color.Black
    End Sub

    Private Sub btnLabel_MouseHover(sender As Object, e As EventArgs) Handles btnLabel.MouseHover

    End Sub

    Private Sub btnLabel_MouseLeave(sender As Object, e As EventArgs) Handles btnLabel.MouseLeave
        Me.BackColor = bgColor
        Me.ForeColor = fgColor
    End Sub

    Private Sub btnImage_MouseEnter(sender As Object, e As EventArgs) Handles btnImage.MouseEnter
        bgColor = Me.BackColor
        fgColor = Me.ForeColor

        Me.BackColor = Color.LightBlue
        Me.ForeColor = Color.Black
    End Sub

    Private Sub btnImage_MouseLeave(sender As Object, e As EventArgs) Handles btnImage.MouseLeave
        Me.BackColor = bgColor
        Me.ForeColor = fgColor
    End Sub

    Private Sub VELVATIXMenuBtn_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class
