' Makes a grid where Enter and Tab move on like Tab when no cell is being edited. Enter, Tab or an
' arrow key first commits an open cell edit. Header cells are drawn with a stretched bitmap and
' centered white text. The constructor turns on double buffering by setting the protected
' DoubleBuffered property through reflection.
Partial Public Class VELVATIXDataGridView

    ''' <summary>
    ''' Created once per grid and reused for every header cell painted.
    ''' </summary>
    Dim imgHeading As Bitmap = (New Bitmap(My.Resources.BlueCaption))
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.GetType().InvokeMember("DoubleBuffered", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.SetProperty, Nothing, Me, New Object() {True})

    End Sub


    ''' <summary>
    ''' Masking with Keys.KeyCode drops modifiers, so Shift+Tab and Ctrl+Enter land in the same
    ''' case, while ProcessTabKey still receives the full keyData. During an edit the edit is
    ''' committed and False is returned. Arrow keys outside edit mode go to the base handling.
    ''' </summary>
    Protected Overrides Function ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean


        Select Case (keyData And Keys.KeyCode)
            Case Keys.Enter, Keys.Tab

                If Me.IsCurrentCellInEditMode Then
                    Me.EndEdit()
                    Return False
                Else
                    Return Me.ProcessTabKey(keyData)
                End If

            Case Keys.Left, Keys.Right, Keys.Up, Keys.Down

                If Me.IsCurrentCellInEditMode Then
                    Me.EndEdit()
                    Return False
                End If

        End Select

        Return MyBase.ProcessDialogKey(keyData)

    End Function

    ''' <summary>
    ''' The same rules apply to keys arriving through the grid's own key processing. e.KeyCode
    ''' already excludes modifiers.
    ''' </summary>
    Protected Overrides Function ProcessDataGridViewKey(ByVal e As System.Windows.Forms.KeyEventArgs) As Boolean


        Select Case e.KeyCode
            Case Keys.Enter, Keys.Tab
                If Me.IsCurrentCellInEditMode Then
                    Me.EndEdit()
                    Return False
                Else
                    Return Me.ProcessTabKey(e.KeyData)
                End If

            Case Keys.Up, Keys.Down, Keys.Left, Keys.Right

                If Me.IsCurrentCellInEditMode Then
                    Me.EndEdit()
                    Return False
                End If

        End Select

        Return MyBase.ProcessDataGridViewKey(e)
    End Function


    Private Sub VELVATIXDataGridView_CellPainting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles MyBase.CellPainting

        Dim brshWhite As SolidBrush = New SolidBrush(Color.Red)
        Dim bgb As SolidBrush = New SolidBrush(Color.White)
        Dim f As New Font("Microsoft Sans Serif", 9.75)
        Dim bgt As SolidBrush = New SolidBrush(Color.White)
        Dim text As String = ""

        Dim sf As New StringFormat()
        sf.Alignment = StringAlignment.Center
        sf.LineAlignment = StringAlignment.Center


        ' RowIndex -1 is the column header row. Within it, ColumnIndex -1 is the top-left corner
        ' cell, which gets the image but no text.
        If e.RowIndex = -1 Then

            ' the top row
            ' Background area
            e.Paint(e.CellBounds, DataGridViewPaintParts.Focus Or DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border Or DataGridViewPaintParts.ContentBackground Or DataGridViewPaintParts.ErrorIcon Or DataGridViewPaintParts.SelectionBackground)

            ' The image is inset one pixel at top and left: bounds (100, 0, 80, 24) give (101, 1,
            ' 79, 23). The paint parts above omit ContentForeground, so the grid's own header text
            ' isn't drawn underneath.
            Dim r As New Rectangle(e.CellBounds.X + 1, e.CellBounds.Y + 1, e.CellBounds.Width - 1, e.CellBounds.Height - 1)

            e.Graphics.DrawImage(imgHeading, r)

            ' only print the text if appropriate
            If e.ColumnIndex > -1 Then
                text = Me.Columns(e.ColumnIndex).HeaderText
                e.Graphics.DrawString(text, f, bgb, r, sf)
            End If

            ' Stops the grid from painting this cell again over the custom drawing.
            e.Handled = True

        End If

        ' These objects are created for every cell painted, header or not, and released here.
        brshWhite.Dispose()
        bgb.Dispose()
        bgt.Dispose()
        f.Dispose()
        sf.Dispose()

    End Sub



End Class
