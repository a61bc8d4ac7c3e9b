''' <summary>
''' A two-column drop-down picker built as a user control: two labels show the chosen row, and a
''' ListView below them is shown by growing the control's own height. Rows enter through addItems. A
''' click or Enter in the list copies that row's texts into the labels and shrinks the control back.
''' selectItem, selectIndex and the getters read or write those labels, so the label text is the
''' only record of the current choice. openCombo toggles between the closed height saved in the
''' constructor and dropdownHeight, and for a drop-up list it also moves Top upward and puts it back
''' on close.
''' </summary>
Public Class VELVATIXCombo
#Region "Variables"
    ''' <summary>
    ''' Height of the control while the list is open; openCombo's toggle only works when this is
    ''' larger than comboHeight, otherwise every call takes the opening branch.
    ''' </summary>
    Private dropdownHeight As Integer
    ''' <summary>
    ''' Closed height, saved once in the constructor from the designer size; every close path
    ''' shrinks back to it.
    ''' </summary>
    Private comboHeight As Integer
    ''' <summary>
    ''' Top before a drop-up opening moved the control, saved on the first openCombo call; 0 means
    ''' not yet saved, and the close paths only restore it when it is above 0.
    ''' </summary>
    Private comboTop As Integer
    Private comboDropUp As Boolean
    Private showGridLines As Boolean
    Private displayOnly As Boolean
    Private darkTheme As Boolean
    Private hoverItem As ListViewItem = Nothing
    Private dataValue As String
#End Region

#Region "Create Events"
    ''' <summary>
    ''' Raised after a list click or Enter has updated the labels and closed the list.
    ''' </summary>
    Public Event VELVATIXCombo_Selected As EventHandler
    ''' <summary>
    ''' Raised by clicks on the header parts before openCombo runs, so it fires even when
    ''' display-only mode keeps the list shut.
    ''' </summary>
    Public Event VELVATIXCombo_Clicked As EventHandler
#End Region

#Region "Design-Time Properties"
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DefaultValue(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    Public Property _column1Width() As Integer
        Get
            ' The label width also becomes the first ListView column width, but only when addItems
            ' creates the columns; later changes leave existing columns as they are.
            Return lblColumn1.Width
        End Get
        Set(ByVal value As Integer)
            lblColumn1.Width = value
        End Set
    End Property
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DefaultValue(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    Public Property _column2Width() As Integer
        Get
            Return lblColumn2.Width
        End Get
        Set(ByVal value As Integer)
            lblColumn2.Width = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DefaultValue(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    Public Property _column1Text() As String
        Get
            ' This label text is the current selection: getSelectedItem returns it,
            ' getSelectedIndex matches against it, and openCombo highlights the row whose text
            ' equals it.
            Return lblColumn1.Text
        End Get
        Set(ByVal value As String)
            lblColumn1.Text = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DefaultValue(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    Public Property _column2Text() As String
        Get
            Return lblColumn2.Text
        End Get
        Set(ByVal value As String)
            lblColumn2.Text = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DefaultValue(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    Public Property _dropdownHeight() As Integer
        Get
            ' Not checked against comboHeight here; see the field note on the toggle rule.
            Return dropdownHeight
        End Get
        Set(ByVal value As Integer)
            dropdownHeight = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DefaultValue(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    Public Property _DataValue As String
        Get
            ' Stored and returned as set; the control itself never reads it.
            Return dataValue
        End Get
        Set(ByVal value As String)
            dataValue = value
        End Set
    End Property


    Public Property _dropUp As Boolean
        Get
            Return comboDropUp
        End Get
        Set(ByVal value As Boolean)
            ' The strip height chosen here is part of the upward offset in openCombo, so switching
            ' direction changes where a drop-up list lands.
            If value <> comboDropUp Then
                comboDropUp = value
                If comboDropUp = True Then
                    VelvatixPanel3.Height = 22
                Else
                    VelvatixPanel3.Height = 8
                End If
            End If
        End Set
    End Property

    Public Property _DisplayOnly As Boolean
        Get
            Return displayOnly
        End Get

        Set(ByVal value As Boolean)
            ' Only stored; openCombo checks it and refuses to open, while the header click
            ' handlers still raise VELVATIXCombo_Clicked.
            If value <> displayOnly Then
                displayOnly = value
            End If
        End Set
    End Property

    Public Property _showGridLines As Boolean
        Get
            Return showGridLines
        End Get
        Set(ByVal value As Boolean)

            ' addItems also reapplies this value to the list on every call.
            If value <> showGridLines Then
                showGridLines = value
                If showGridLines = True Then
                    ListView1.GridLines = True
                Else
                    ListView1.GridLines = False
                End If
            End If
        End Set
    End Property

    Public Property _DarkTheme As Boolean
        Get
            Return darkTheme
        End Get
        Set(ByVal value As Boolean)
            ' Applied only on change, and the field starts False, so setting False first does
            ' nothing and the light look comes from the designer state.
            If value <> darkTheme Then
                darkTheme = value
                If darkTheme = True Then
                    VelvatixPanel1.BackgroundImage = Nothing
                    VelvatixPanel1.BackColor = Color.Black
                    lblColumn1.ForeColor = Color.Gainsboro
                    lblColumn2.ForeColor = Color.Gainsboro
                    ListView1.BackColor = Color.Black
                    ListView1.ForeColor = Color.Gainsboro
                Else
                    ' Light mode restores the bitmap and makes the panel transparent so the image
                    ' shows through.
                    VelvatixPanel1.BackgroundImage = My.Resources.cb_silver
                    lblColumn1.ForeColor = Color.FromArgb(64, 64, 64)
                    lblColumn2.ForeColor = Color.FromArgb(64, 64, 64)
                    VelvatixPanel1.BackColor = Color.Transparent
                    ListView1.BackColor = Color.White
                    ListView1.ForeColor = SystemColors.WindowText
                End If
            End If
        End Set
    End Property
#End Region

#Region "Methods"
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' DoubleBuffered is protected, so it is set through reflection on this instance to cut
        ' flicker when the height changes.
        Me.GetType.InvokeMember("DoubleBuffered", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.SetProperty, Nothing, Me, New Object() {True})
        ' Read after InitializeComponent so the designer size becomes the closed height.
        comboHeight = Me.Height
        ListView1.View = View.Details
        ListView1.GridLines = showGridLines
        ListView1.FullRowSelect = True
        ListView1.ShowItemToolTips = True
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' The first call on an empty list fixes the column count: two columns if item2 is not DBNull,
    ''' one otherwise, with widths taken from the header labels at that moment.
    ''' </summary>
    Public Sub addItems(ByVal item1 As Object, ByVal item2 As Object)
        ListView1.HeaderStyle = ColumnHeaderStyle.None
        If darkTheme = False Then
            ListView1.View = View.Details
            ListView1.GridLines = showGridLines
            ' With drop-up off the strip is hidden; with it on, 22 pixels, the same value used by
            ' the drop-up offset in openCombo.
            If comboDropUp = False Then VelvatixPanel3.Height = 0 Else VelvatixPanel3.Height = 22
        Else
            ListView1.View = View.Details
            ListView1.GridLines = showGridLines
            If comboDropUp = False Then VelvatixPanel3.Height = 0 Else VelvatixPanel3.Height = 22

        End If
        ' Columns are built only once; clearItems removes them, so the next addItems builds them
        ' again.
        If ListView1.Columns.Count = 0 Then
            If IsDBNull(item2) = False Then
                ListView1.Columns.Add("lstColumn1", lblColumn1.Width)
                ListView1.Columns.Add("lstColumn2", lblColumn2.Width)
            Else
                ListView1.Columns.Add("lstColumn1", lblColumn1.Width)
            End If
        End If
        Dim lvi As ListViewItem = ListView1.Items.Add(item1)
        ' Only DBNull counts as no second value; a two-value row also gets the first image index.
        If IsDBNull(item2) = False Then
            lvi.SubItems.Add(item2)
            lvi.ImageIndex = 0
        End If

    End Sub

    Public Sub clearItems()
        ' ListView.Clear drops columns as well as items, and emptying the labels means
        ' getSelectedItem returns an empty string afterwards.
        ListView1.Clear()
        lblColumn1.Text = ""
        lblColumn2.Text = ""
    End Sub

    ''' <summary>
    ''' Matches the first row whose first column equals s. The labels are blanked first, so no match
    ''' leaves both empty. The list's own selection is not changed and no event is raised.
    ''' </summary>
    Public Sub selectItem(ByVal s As String)
        lblColumn1.Text = ""
        lblColumn2.Text = ""
        Dim lvi As Object

        For Each lvi In ListView1.Items
            If lvi.subItems(0).Text = s Then
                lblColumn1.Text = lvi.subItems(0).Text
                If lvi.subItems.count > 1 Then
                    lblColumn2.Text = lvi.subItems(1).Text
                End If
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Counts rows from 0 until the position matches, so itemIndex 2 picks the third row; a
    ''' negative or too-large index leaves both labels blank.
    ''' </summary>
    Public Sub selectIndex(ByVal itemIndex As Integer)
        lblColumn1.Text = ""
        lblColumn2.Text = ""
        Dim index As Integer = -1
        Dim lvi As Object
        For Each lvi In ListView1.Items
            index += 1
            If index = itemIndex Then
                lblColumn1.Text = lvi.subItems(0).Text
                If lvi.subItems.count > 1 Then
                    lblColumn2.Text = lvi.subItems(1).Text
                End If
                Exit For
            End If
        Next

    End Sub

    Public Function getSelectedItem() As String
        ' The header label text, not the ListView selection, is returned.
        Return lblColumn1.Text
    End Function

    ''' <summary>
    ''' Returns the position of the first entry whose text equals the header label. With no match,
    ''' or with an empty list, it returns -1.
    ''' </summary>
    Public Function getSelectedIndex() As Integer
        Dim index As Integer = -1
        Dim lvi As Object
        For Each lvi In ListView1.Items
            index += 1
            ' Compares against the label, so after clearItems this returns -1 unless some row has
            ' empty first-column text.
            If lblColumn1.Text = lvi.subItems(0).Text Then Return index
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The event is raised before openCombo, so a handler can change state such as display-only
    ''' mode before the list opens.
    ''' </summary>
    Private Sub Panel1_Click(sender As Object, e As EventArgs) Handles Panel1.Click
        RaiseEvent VELVATIXCombo_Clicked(Me, New EventArgs)
        openCombo()
    End Sub

    ''' <summary>
    ''' Acts as a toggle: a control taller than comboHeight is closed, anything else is opened.
    ''' </summary>
    Public Sub openCombo()
        If displayOnly = True Then Exit Sub
        Me.BringToFront()
        ' Captured only while still 0, so a later drop-up opening measures from the first position
        ' rather than from a Top it moved itself.
        If comboTop = 0 Then comboTop = Me.Top
        If Me.Height > comboHeight Then
            Me.Height = comboHeight
            If comboDropUp = True And comboTop > 0 Then
                Me.Top = comboTop
            End If
        Else
            If comboDropUp = True Then
                ' Moves the top up by the open height less the strip and 2 pixels. Example:
                ' comboTop 200, dropdownHeight 150, strip 22 gives Top 200 - 150 + 22 + 2 = 74.
                Me.Top = comboTop - dropdownHeight + VelvatixPanel3.Height + 2
            End If
            Me.Height = dropdownHeight
            ' Focus goes to the list so Enter and LostFocus reach its handlers, and the old
            ' highlight is cleared before the current row is marked.
            ListView1.Focus()
            ListView1.SelectedItems.Clear()
            Dim lvi As ListViewItem
            For Each lvi In ListView1.Items()
                ' Matches on the first column text, so with duplicate texts the earliest row is
                ' highlighted and scrolled into view.
                If lvi.Text = lblColumn1.Text Then
                    lvi.Selected = True
                    lvi.Focused = True
                    lvi.EnsureVisible()
                    Exit For
                End If
            Next
        End If

    End Sub

    Private Sub lblColumn2_Click(sender As Object, e As EventArgs) Handles lblColumn2.Click
        RaiseEvent VELVATIXCombo_Clicked(Me, New EventArgs)
        openCombo()
    End Sub

    Private Sub lblColumn1_Click(sender As Object, e As EventArgs) Handles lblColumn1.Click
        RaiseEvent VELVATIXCombo_Clicked(Me, New EventArgs)
        openCombo()
    End Sub

    Private Sub VelvatixPanel3_Click(sender As Object, e As EventArgs) Handles VelvatixPanel3.Click
        RaiseEvent VELVATIXCombo_Clicked(Me, New EventArgs)
        openCombo()
    End Sub

    Private Sub ListView1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListView1.Click

        ' sender is the ListView, reached late-bound. With columns, both cells are copied and the
        ' second label is blanked for one-column rows; without columns, only the item text is
        ' used.
        If sender.columns.count > 0 Then
            lblColumn1.Text = sender.selectedItems(0).subItems(0).Text
            If sender.selectedItems(0).subItems.count > 1 Then
                lblColumn2.Text = sender.selectedItems(0).subItems(1).Text
            Else
                lblColumn2.Text = ""
            End If
        Else
            lblColumn1.Text = sender.selectedItems(0).Text
        End If

        ' Closing happens before the event, so Selected handlers see the control at its closed
        ' size and position.
        Me.Height = comboHeight
        If comboDropUp = True And comboTop > 0 Then
            Me.Top = comboTop
        End If
        RaiseEvent VELVATIXCombo_Selected(Me, New EventArgs)
    End Sub

    Private Sub ListView1_ItemMouseHover(sender As Object, e As ListViewItemMouseHoverEventArgs) Handles ListView1.ItemMouseHover

    End Sub

    ''' <summary>
    ''' Only Enter commits a row; arrow keys just move the list's highlight. With nothing
    ''' highlighted, Enter does nothing.
    ''' </summary>
    Private Sub ListView1_KeyDown(sender As Object, e As KeyEventArgs) Handles ListView1.KeyDown
        If e.KeyCode = Keys.Enter Then
            If sender.selectedItems.count = 0 Then Exit Sub
            If sender.columns.count > 0 Then
                lblColumn1.Text = sender.selectedItems(0).subItems(0).Text
                If sender.selectedItems(0).subItems.count > 1 Then
                    lblColumn2.Text = sender.selectedItems(0).subItems(1).Text
                Else
                    lblColumn2.Text = ""
                End If
            Else
                lblColumn1.Text = sender.selectedItems(0).Text
            End If

            Me.Height = comboHeight
            If comboDropUp = True And comboTop > 0 Then
                Me.Top = comboTop
            End If
            RaiseEvent VELVATIXCombo_Selected(Me, New EventArgs)
        End If
    End Sub

    Private Sub ListView1_LostFocus(sender As Object, e As EventArgs) Handles ListView1.LostFocus
        ' The height and, for a drop-up list, the top are restored here.
        If Me.Height > comboHeight Then
            Me.Height = comboHeight
            If comboDropUp = True And comboTop > 0 Then
                Me.Top = comboTop
            End If
        End If
    End Sub

    Private Sub ListView1_MouseMove(sender As Object, e As MouseEventArgs) Handles ListView1.MouseMove

    End Sub

    Private Sub lblColumn1_MouseEnter(sender As Object, e As EventArgs) Handles lblColumn1.MouseEnter
        ' The hand cursor is shown over each header label and VelvatixPanel1, and each MouseLeave
        ' handler sets it back to the default.
        Me.Cursor = Cursors.Hand
    End Sub

    Private Sub lblColumn1_MouseLeave(sender As Object, e As EventArgs) Handles lblColumn1.MouseLeave
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub lblColumn2_MouseEnter(sender As Object, e As EventArgs) Handles lblColumn2.MouseEnter
        Me.Cursor = Cursors.Hand
    End Sub

    Private Sub lblColumn2_MouseLeave(sender As Object, e As EventArgs) Handles lblColumn2.MouseLeave
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub VelvatixPanel1_MouseEnter(sender As Object, e As EventArgs) Handles VelvatixPanel1.MouseEnter
        Me.Cursor = Cursors.Hand
    End Sub

    Private Sub VelvatixPanel1_MouseLeave(sender As Object, e As EventArgs) Handles VelvatixPanel1.MouseLeave
        Me.Cursor = Cursors.Default
    End Sub

#End Region

End Class
