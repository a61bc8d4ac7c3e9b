' Exercises the VELVATIX controls as a user would: the tests call their public methods and reach
' their private event handlers and protected key overrides by reflection, then check labels,
' selection, colours and raised events. Controls that handle keys are first put on a shown form so
' they have a window handle, and that form is disposed at the end. The last test wires a combo, a
' check box and a button together on one form.
Imports System.Reflection
Imports RalreNor

' The jobs of 007_RalreNor's controls, through the controls themselves.
Public Class RalreNorTests

    ''' <summary>
    ''' The handler is called with the control as sender and empty event args, as a click or mouse
    ''' event would; a wrong name makes GetMethod return Nothing and Invoke throw a
    ''' NullReferenceException.
    ''' </summary>
    Private Shared Sub Click(target As Object, handlerName As String)
        target.GetType().GetMethod(handlerName, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, New Object() {target, EventArgs.Empty})
    End Sub

    <Fact>
    Public Sub ComboAddsTwoColumnItemsAndSelectsByItemAndIndex()
        Dim c As New VELVATIXCombo()
        c.addItems("A1", "Alpha")
        c.addItems("B2", "Beta")
        c.selectItem("B2")
        Assert.Equal("B2", c.getSelectedItem())
        Assert.Equal("Beta", c.lblColumn2.Text)
        Assert.Equal(1, c.getSelectedIndex())
        c.selectIndex(0)
        Assert.Equal("A1", c.getSelectedItem())
        Assert.Equal("Alpha", c.lblColumn2.Text)
        ' An index past the last item leaves nothing selected, so the selected item reads as
        ' empty.
        c.selectIndex(5)
        Assert.Equal("", c.getSelectedItem())
    End Sub

    <Fact>
    Public Sub ComboEnterOnAnOpenListWithNothingChosen_KeepsItEmpty()
        Dim f As New Form()
        Dim c As New VELVATIXCombo()
        f.Controls.Add(c)
        f.Show()
        c.addItems("A1", "Alpha")
        ' The list is opened with no row chosen before Enter reaches the list view.
        c.openCombo()
        ' OnKeyDown is protected, so it is reached by reflection on the list view's own type.
        c.ListView1.GetType().GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c.ListView1, New Object() {New KeyEventArgs(Keys.Enter)})
        Assert.Equal("", c.getSelectedItem())
        f.Dispose()
    End Sub

    <Fact>
    Public Sub TreeHoldsGroupsWithCheckableItems()
        Dim tv As New VELVATIXTreeView()
        tv.addTreeViewGroup("Stock", Nothing)
        tv.addTreeViewItem("Stock", "Products", Nothing)
        ' The group Nowhere does not exist, and the count below expects this item not to be added.
        tv.addTreeViewItem("Nowhere", "Lost", Nothing)
        ' Child 1 of the flow panel is taken as the Stock group's item container, and child 2 of
        ' its one item as the check box.
        Dim items = tv.flpTreeView.Controls(1).Controls
        Assert.Equal(1, items.Count)
        Dim cb = CType(items(0).Controls(2), VELVATIXCheckBox)
        tv.checkTreeViewItem("Products")
        Assert.True(cb.Checked)
        tv.unCheckTreeViewItem("Products")
        Assert.False(cb.Checked)
    End Sub

    <Fact>
    Public Sub GridEnterMovesLikeTab()
        Dim f As New Form()
        Dim g As New VELVATIXDataGridView()
        f.Controls.Add(g)
        f.Show()
        g.ColumnCount = 2
        g.Rows.Add("a", "b")
        g.CurrentCell = g.Rows(0).Cells(0)
        ' ProcessDialogKey is protected and called directly with Enter; the current cell is
        ' expected to move from column 0 to column 1, as Tab would.
        g.GetType().GetMethod("ProcessDialogKey", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(g, New Object() {Keys.Enter})
        Assert.Equal(1, g.CurrentCell.ColumnIndex)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub ButtonRaisesClickedFromLabelAndImage()
        Dim b As New VELVATIXButton()
        Dim n As Integer = 0
        ' The label and the image handlers must both raise the same Clicked event, so the count
        ' reaches 2.
        AddHandler b.VELVATIXButton_Clicked, Sub(s, e) n += 1
        Click(b, "btnLabel_Click")
        Click(b, "btnImage_Click")
        Assert.Equal(2, n)
    End Sub

    <Fact>
    Public Sub TransactionButtonWithItsOwnColour_ShowsTheHoverColourAndGetsItsColourBack()
        Dim b As New VelvatixTransactionButton With {._ButtonBackColor = Color.White, ._ButtonHoverBackColor = Color.LightBlue}
        Click(b, "btnPanel_MouseEnter")
        Assert.Equal(Color.LightBlue, b.btnPanel.BackColor)
        Click(b, "btnPanel_MouseLeave")
        ' Leaving puts _ButtonBackColor back on the panel, while the control's own background
        ' stays Transparent.
        Assert.Equal(Color.White, b.btnPanel.BackColor)
        Assert.Equal(Color.Transparent, b.BackColor)
    End Sub

    <Fact>
    Public Sub CheckBoxTogglesOnClickUnlessDisplayOnly()
        Dim cb As New VELVATIXCheckBox()
        Dim raised As Boolean = False
        AddHandler cb.VELVATIXCheckBox_Clicked, Sub(s, e) raised = True
        Click(cb, "PictureBox1_Click")
        Assert.True(cb.Checked And raised)
        ' A second click, through the label this time, toggles the box back off.
        Click(cb, "chkLabel_Click")
        Assert.False(cb.Checked)
        ' With DisplayOnly set, a click must leave the box unchecked.
        cb.DisplayOnly = True
        Click(cb, "PictureBox1_Click")
        Assert.False(cb.Checked)
    End Sub

    <Fact>
    Public Sub ReadmeExample_FormHoldsAComboACheckBoxAndAButton()
        Dim f As New Form With {.Text = "Order"}
        Dim supplier As New VELVATIXCombo With {.Location = New Point(10, 10)}
        supplier.addItems("S1", "Parts Co") : supplier.addItems("S2", "Brake World")
        Dim urgent As New VELVATIXCheckBox With {._labelText = "Urgent", .Location = New Point(10, 50)}
        Dim send As New VELVATIXButton With {._labelText = "Send", .Location = New Point(10, 90)}
        ' The handler reads the combo and the check box at click time, so it sees the state set
        ' just before the click.
        AddHandler send.VELVATIXButton_Clicked, Sub(s, e) f.Text = supplier.getSelectedItem() & If(urgent.Checked, " urgent", "")
        f.Controls.AddRange({supplier, urgent, send})
        f.Show()
        ' Index 1 is S2; with Urgent checked the caption becomes S2 urgent.
        supplier.selectIndex(1)
        Click(urgent, "PictureBox1_Click")
        Click(send, "btnLabel_Click")
        Assert.Equal("S2 urgent", f.Text)
        f.Dispose()
    End Sub

End Class
