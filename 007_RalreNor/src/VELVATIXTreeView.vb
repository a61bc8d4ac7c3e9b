' Builds a collapsible two-level list inside flpTreeView out of plain WinForms controls. Each
' group is a header Panel followed by a FlowLayoutPanel that holds the group's item Panels, and
' both carry the group caption as Tag. Every lookup matches on these Tags and on fixed child
' positions: the arrow comes first in a header, and an item holds its image, label and check box
' in that order. A group must exist before items can be added to it. Two fields track the
' selection; clicks and selectTreeViewItem update them, clearTreeView resets them, and the host
' hears about clicks through the two events.
Imports System.IO

Public Class VELVATIXTreeView
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Caption and Panel of the selected item, kept as a pair so the old selection can be repainted
    ''' before a new one is highlighted. Hover code compares against the caption alone.
    ''' </summary>
    Private itemSelectedTag As String = ""
    Private itemSelected As Panel = Nothing
    Private imgGroupHeader As Image = Nothing
    Private imgItem As Image = Nothing

    ''' <summary>
    ''' Raised on an item click with the item's Panel as sender; its Tag holds the caption.
    ''' </summary>
    Public Event VELVATIXTreeView_ItemSelected As System.EventHandler
    Public Event VELVATIXTreeView_ItemCheckBox_Clicked As System.EventHandler

    ''' <summary>
    ''' After designer setup, reflection with NonPublic binding sets DoubleBuffered on this
    ''' instance, so the many small child controls repaint with less flicker.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.GetType().InvokeMember("DoubleBuffered", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.SetProperty, Nothing, Me, New Object() {True})

    End Sub

    Public Property _GroupImage() As Image
        Get
            Return imgGroupHeader
        End Get
        Set(ByVal value As Image)
            imgGroupHeader = value
        End Set
    End Property

    Public Property _ItemImage() As Image
        Get
            Return imgItem
        End Get
        Set(ByVal value As Image)
            imgItem = value
        End Set
    End Property

    ''' <summary>
    ''' Appends a header Panel and then an empty content FlowLayoutPanel, both tagged with
    ''' tvCaption. The caption is the group's only key: with duplicate captions, lookups reach only
    ''' the first group.
    ''' </summary>
    Public Sub addTreeViewGroup(ByVal tvCaption As String, ByVal tvImage As Image)

        Dim newgroup As New Panel
        Dim newgroupImage As PictureBox
        Dim newgroupImage2 As PictureBox
        Dim newgroupName As Label
        Dim newgroupitem As FlowLayoutPanel

        newgroup.BackColor = Color.DimGray
        newgroup.Height = &H20
        newgroup.Width = Me.flpTreeView.Width - 8
        newgroup.Tag = tvCaption
        ' The panel and each of its three children are wired to Group_Click, so a click anywhere
        ' on the header toggles the group.
        AddHandler newgroup.Click, AddressOf Group_Click

        newgroupImage = New PictureBox
        ' The arrow must be the header's first child because the toggle, open and close code reach
        ' it as controls(0). It starts as the down arrow at (10,14), which matches the expanded
        ' state the group has on creation.
        newgroupImage.Image = My.Resources.treedownBlackArrow1
        newgroupImage.Location = New System.Drawing.Point(&HA, &HE)
        newgroupImage.Size = New System.Drawing.Size(9, 5)
        newgroupImage.SizeMode = PictureBoxSizeMode.CenterImage
        AddHandler newgroupImage.Click, AddressOf Group_Click
        newgroup.Controls.Add(newgroupImage)

        newgroupImage2 = New PictureBox
        newgroupImage2.Image = tvImage
        newgroupImage2.Location = New System.Drawing.Point(&H18, &H4)
        newgroupImage2.Size = New System.Drawing.Size(&H18, &H18)
        newgroupImage2.SizeMode = PictureBoxSizeMode.CenterImage
        AddHandler newgroupImage2.Click, AddressOf Group_Click
        newgroup.Controls.Add(newgroupImage2)

        newgroupName = New Label()
        newgroupName.AutoSize = True
        newgroupName.AutoEllipsis = True
        newgroupName.ForeColor = Color.Gainsboro
        newgroupName.Font = New System.Drawing.Font("Microsoft Sans Serif", 12, FontStyle.Regular, GraphicsUnit.Point, 0)
        newgroupName.Text = tvCaption
        newgroupName.Location = New System.Drawing.Point(&H34, &H6)
        AddHandler newgroupName.Click, AddressOf Group_Click
        newgroup.Controls.Add(newgroupName)

        Me.flpTreeView.Controls.Add(newgroup)

        ' The content panel is added right after its header. openGroup and closeGroup depend on
        ' this order, because a FlowLayoutPanel also passes their TypeOf Panel test.
        newgroupitem = New FlowLayoutPanel
        newgroupitem.AutoSize = True
        newgroupitem.Width = Me.flpTreeView.Width - 8
        newgroupitem.AutoScroll = False
        newgroupitem.BackColor = Color.Transparent
        newgroupitem.Tag = tvCaption
        newgroupitem.Dock = DockStyle.Top
        Me.flpTreeView.Controls.Add(newgroupitem)

        ' Re-fits every header and item width to the current scroll-bar state.
        sizeItems()

    End Sub

    ''' <summary>
    ''' A control sitting directly in a FlowLayoutPanel is taken as the header itself. Otherwise it
    ''' is the arrow, icon or label, and its parent header is toggled.
    ''' </summary>
    Private Sub Group_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If TypeOf sender.Parent Is System.Windows.Forms.FlowLayoutPanel Then
            toggleGroup(sender)
        Else
            toggleGroup(sender.parent)
        End If
    End Sub

    ''' <summary>
    ''' Finds the first content panel whose Tag equals the header's Tag and flips its visibility.
    ''' The arrow becomes a right arrow (5x10 at 10,10) when collapsed and a down arrow (9x5 at
    ''' 10,14) when expanded. Calls are late-bound, so groupHeader must expose Tag and Controls.
    ''' </summary>
    Private Sub toggleGroup(ByVal groupHeader)
        Dim objItem

        For Each objItem In Me.flpTreeView.Controls
            If TypeOf objItem Is System.Windows.Forms.FlowLayoutPanel Then
                If objItem.tag = groupHeader.tag Then
                    If objItem.visible = True Then
                        objItem.visible = False
                        groupHeader.controls(0).image = My.Resources.treerightBlackArrow
                        groupHeader.controls(0).Size = New System.Drawing.Size(5, 10)
                        groupHeader.controls(0).Location = New System.Drawing.Point(10, 10)
                        Exit Sub
                    Else
                        objItem.visible = True
                        groupHeader.controls(0).image = My.Resources.treedownBlackArrow1
                        groupHeader.controls(0).Size = New System.Drawing.Size(9, 5)
                        groupHeader.controls(0).Location = New System.Drawing.Point(10, 14)
                        Exit Sub
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Shows the named group and sets its arrow to the down state. Nothing happens if no content
    ''' panel carries the caption.
    ''' </summary>
    Public Sub openGroup(ByVal groupCaption)

        Dim objItem
        Dim groupItem

        For Each objItem In Me.flpTreeView.Controls
            If TypeOf objItem Is System.Windows.Forms.FlowLayoutPanel Then
                If objItem.tag = groupCaption Then
                    objItem.visible = True
                    For Each groupItem In Me.flpTreeView.Controls
                        ' Content panels pass this test too, but the header precedes its content
                        ' panel, so the header is the first match.
                        If TypeOf groupItem Is System.Windows.Forms.Panel Then
                            If groupItem.tag = groupCaption Then
                                groupItem.controls(0).image = My.Resources.treedownBlackArrow1
                                groupItem.controls(0).Size = New System.Drawing.Size(9, 5)
                                groupItem.controls(0).Location = New System.Drawing.Point(10, 14)
                                Exit Sub
                            End If
                        End If
                    Next
                    Exit Sub
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Mirror of openGroup: hides the content panel and sets the right-arrow state.
    ''' </summary>
    Public Sub closeGroup(ByVal groupCaption)

        Dim objItem
        Dim groupItem

        For Each objItem In Me.flpTreeView.Controls
            If TypeOf objItem Is System.Windows.Forms.FlowLayoutPanel Then
                If objItem.tag = groupCaption Then
                    objItem.visible = False
                    For Each groupItem In Me.flpTreeView.Controls
                        If TypeOf groupItem Is System.Windows.Forms.Panel Then
                            If groupItem.tag = groupCaption Then
                                groupItem.controls(0).image = My.Resources.treerightBlackArrow
                                groupItem.controls(0).Size = New System.Drawing.Size(5, 10)
                                groupItem.controls(0).Location = New System.Drawing.Point(10, 10)
                                Exit Sub
                            End If
                        End If
                    Next
                    Exit Sub
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Disposes every header, content panel and item, then forgets the selection. The outer loop
    ''' repeats until flpTreeView holds nothing, so any control a single pass leaves behind is
    ''' handled on the next pass.
    ''' </summary>
    Public Sub clearTreeView()
        Dim objItem
        Dim groupItem

        While Me.flpTreeView.Controls.Count > 0

            For Each objItem In Me.flpTreeView.Controls
                ' Disposing a control removes it from its parent's Controls, so repeatedly
                ' disposing the first child empties the container.
                While objItem.haschildren = True
                    objItem.controls(0).Dispose()
                End While
            Next

            For Each groupItem In Me.flpTreeView.Controls
                Me.flpTreeView.Controls.Remove(groupItem)
                groupItem.Dispose()
            Next
        End While

        ' Cleared so a later click does not repaint an item that has already been disposed.
        itemSelectedTag = ""
        itemSelected = Nothing

    End Sub


    ''' <summary>
    ''' Shows each item's check box, which is controls(2) in every item Panel. Check boxes are
    ''' hidden on creation, and hideCheckBoxes reverses this.
    ''' </summary>
    Public Sub showCheckBoxes()

        Dim objGroup
        Dim objItem

        For Each objGroup In Me.flpTreeView.Controls
            If TypeOf objGroup Is System.Windows.Forms.FlowLayoutPanel Then
                For Each objItem In objGroup.Controls
                    If TypeOf objItem Is System.Windows.Forms.Panel Then
                        objItem.controls(2).visible = True
                    End If
                Next
            End If
        Next

    End Sub

    Public Sub hideCheckBoxes()

        Dim objGroup
        Dim objItem

        For Each objGroup In Me.flpTreeView.Controls
            If TypeOf objGroup Is System.Windows.Forms.FlowLayoutPanel Then
                For Each objItem In objGroup.Controls
                    If TypeOf objItem Is System.Windows.Forms.Panel Then
                        objItem.controls(2).visible = False
                    End If
                Next
            End If
        Next


    End Sub

    ''' <summary>
    ''' Hover highlight, which skips any item whose caption matches the selection. Items in other
    ''' groups that share the selected caption therefore get no highlight. As in Group_Click, the
    ''' parent test tells the item Panel apart from its children.
    ''' </summary>
    Private Sub Item_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs)
        If TypeOf sender.Parent Is System.Windows.Forms.FlowLayoutPanel Then
            If sender.tag <> itemSelectedTag Then
                sender.backcolor = Color.Silver
                Me.Cursor = Cursors.Hand
            End If
        Else
            If sender.parent.tag <> itemSelectedTag Then
                Me.Cursor = Cursors.Hand
                sender.parent.backcolor = Color.Silver
            End If
        End If
    End Sub

    ''' <summary>
    ''' Restores Gainsboro on leave, not the Transparent colour an item is created with.
    ''' </summary>
    Private Sub Item_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        If TypeOf sender.Parent Is System.Windows.Forms.FlowLayoutPanel Then
            If sender.tag <> itemSelectedTag Then
                Me.Cursor = Cursors.Default
                sender.backcolor = Color.Gainsboro
            End If
        Else
            If sender.parent.tag <> itemSelectedTag Then
                Me.Cursor = Cursors.Default
                sender.parent.backcolor = Color.Gainsboro
            End If
        End If
    End Sub

    ''' <summary>
    ''' Repaints the previous selection in the normal scheme, highlights the clicked item's Panel in
    ''' blue (75,108,158) with a white label, and records it. The event then reports the Panel
    ''' rather than the child control that was clicked.
    ''' </summary>
    Private Sub Item_Selected(ByVal sender As Object, ByVal e As System.EventArgs)

        If itemSelectedTag > "" Then
            'Return prior selected item to orignal color scheme
            itemSelected.BackColor = Color.Gainsboro
            itemSelected.Controls(1).ForeColor = Color.DimGray
        End If

        ' The sender is either the item Panel itself or one of its children, so the Panel is found
        ' the same way as in the hover handlers.
        If TypeOf sender.Parent Is System.Windows.Forms.FlowLayoutPanel Then
            sender.backcolor = Color.FromArgb(75, 108, 158)
            sender.controls(1).forecolor = Color.White
            itemSelectedTag = sender.tag
            itemSelected = sender
            RaiseEvent VELVATIXTreeView_ItemSelected(sender, New System.EventArgs())
        Else
            sender.parent.backcolor = Color.FromArgb(75, 108, 158)
            sender.parent.controls(1).forecolor = Color.White
            itemSelectedTag = sender.parent.tag
            itemSelected = sender.parent
            RaiseEvent VELVATIXTreeView_ItemSelected(sender.parent, New System.EventArgs())
        End If

    End Sub

    ''' <summary>
    ''' Applies the same colours and state as a click, using the caption as the key across all
    ''' groups.
    ''' </summary>
    Public Sub selectTreeViewItem(ByVal tvCaption As String)

        Dim c As Control
        Dim objitem As Control

        For Each c In Me.flpTreeView.Controls
            If TypeOf c Is System.Windows.Forms.FlowLayoutPanel Then
                For Each objitem In c.Controls
                    If TypeOf objitem Is System.Windows.Forms.Panel Then
                        If objitem.Tag = tvCaption Then
                            ' Unlike a click, this raises no VELVATIXTreeView_ItemSelected event.
                            ' Only the first item with the caption, in group order, is selected.
                            If itemSelectedTag > "" Then
                                'Return prior selected item to orignal color scheme
                                itemSelected.BackColor = Color.Gainsboro
                                itemSelected.Controls(1).ForeColor = Color.DimGray
                            End If

                            objitem.BackColor = Color.FromArgb(75, 108, 158)
                            objitem.Controls(1).ForeColor = Color.White
                            ' Recording the item here lets the next click or call repaint it back
                            ' to the normal scheme.
                            itemSelectedTag = objitem.Tag
                            itemSelected = objitem

                            Exit Sub
                        End If
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Checks the box of every item with this caption in every group; the loop does not stop at the
    ''' first match.
    ''' </summary>
    Public Sub checkTreeViewItem(ByVal tvCaption As String)

        Dim c As Control
        Dim objitem As Control
        Dim cb As VELVATIXCheckBox

        For Each c In Me.flpTreeView.Controls
            If TypeOf c Is System.Windows.Forms.FlowLayoutPanel Then
                For Each objitem In c.Controls
                    If TypeOf objitem Is System.Windows.Forms.Panel Then
                        If objitem.Tag = tvCaption Then
                            ' The check box is the third child because addTreeViewItem adds it
                            ' after the image and label.
                            cb = objitem.Controls(2)
                            cb.Checked = True
                        End If
                    End If
                Next
            End If
        Next

    End Sub

    ''' <summary>
    ''' Counterpart of checkTreeViewItem: clears the box on every item with the caption.
    ''' </summary>
    Public Sub unCheckTreeViewItem(ByVal tvCaption As String)

        Dim c As Control
        Dim objitem As Control
        Dim cb As VELVATIXCheckBox

        For Each c In Me.flpTreeView.Controls
            If TypeOf c Is System.Windows.Forms.FlowLayoutPanel Then
                For Each objitem In c.Controls
                    If TypeOf objitem Is System.Windows.Forms.Panel Then
                        If objitem.Tag = tvCaption Then
                            cb = objitem.Controls(2)
                            cb.Checked = False
                        End If
                    End If
                Next
            End If
        Next

    End Sub

    ''' <summary>
    ''' Adds an item Panel to the end of the named group's content panel. If no group has that
    ''' caption, the call silently does nothing.
    ''' </summary>
    Public Sub addTreeViewItem(ByVal tvGroup As String, ByVal tvCaption As String, ByVal tvImage As Image)

        Dim objFLP As FlowLayoutPanel
        Dim newItem As Panel
        Dim newItemImage As PictureBox
        Dim newItemName As Label
        Dim newcb As VELVATIXCheckBox
        Dim relativePath As String

        objFLP = GetTVGroup(tvGroup)

        If IsNothing(objFLP) Then
            Exit Sub
        End If

        ' Items are 16 pixels narrower than the view, 8 less than headers, which leaves the indent
        ' that sizeItems keeps.
        newItem = New Panel
        newItem.BackColor = Color.Transparent
        newItem.Height = &H18
        newItem.Width = Me.flpTreeView.Width - 16
        newItem.Tag = tvCaption
        AddHandler newItem.MouseEnter, AddressOf Item_MouseEnter
        AddHandler newItem.MouseLeave, AddressOf Item_MouseLeave
        AddHandler newItem.Click, AddressOf Item_Selected

        newItemImage = New PictureBox
        relativePath = Path.GetFullPath(Application.StartupPath & "\..\..\Resources\")
        newItemImage.Image = tvImage
        newItemImage.Location = New System.Drawing.Point(&H1B, &H2)
        newItemImage.Size = New System.Drawing.Size(&H10, &H10)
        newItemImage.SizeMode = PictureBoxSizeMode.StretchImage
        AddHandler newItemImage.MouseEnter, AddressOf Item_MouseEnter
        AddHandler newItemImage.MouseLeave, AddressOf Item_MouseLeave
        AddHandler newItemImage.Click, AddressOf Item_Selected
        newItem.Controls.Add(newItemImage)

        newItemName = New Label()
        newItemName.AutoSize = False
        newItemName.AutoEllipsis = True
        ' The label is fixed at 50 pixels narrower than the item, so long captions end in an
        ' ellipsis instead of running under the edge.
        newItemName.Width = newItem.Width - 50
        newItemName.ForeColor = Color.DimGray
        newItemName.Font = New System.Drawing.Font("Arial", 10, FontStyle.Regular, GraphicsUnit.Point, 0)
        newItemName.Text = tvCaption
        newItemName.Location = New System.Drawing.Point(&H34, &H3)
        AddHandler newItemName.MouseEnter, AddressOf Item_MouseEnter
        AddHandler newItemName.MouseLeave, AddressOf Item_MouseLeave
        AddHandler newItemName.Click, AddressOf Item_Selected
        newItem.Controls.Add(newItemName)

        ' Added last so it is controls(2). It stays hidden until showCheckBoxes, and its clicks
        ' are relayed through VELVATIXCheckBox_Clicked.
        newcb = New VELVATIXCheckBox()
        newcb.Visible = False
        newcb.Location = New System.Drawing.Point(3, 1)
        newcb.Width = &H12
        AddHandler newcb.VELVATIXCheckBox_Clicked, AddressOf VELVATIXCheckBox_Clicked
        newItem.Controls.Add(newcb)

        objFLP.Controls.Add(newItem)

        sizeItems()

    End Sub

    ''' <summary>
    ''' Sets widths from flpTreeView's width, with 20 more pixels taken off while the horizontal
    ''' scroll bar shows. With a width of 200 and no scroll bar, headers and content panels (a
    ''' FlowLayoutPanel is also a Panel) become 192 and items 184. With the bar showing they become
    ''' 172 and 164.
    ''' </summary>
    Private Sub sizeItems()
        Dim i As Integer
        Dim objItem
        Dim objgroupItem As Control

        If flpTreeView.HorizontalScroll.Visible = False Then
            i = 8
        Else
            i = 28
        End If

        For Each objgroupItem In Me.flpTreeView.Controls
            If TypeOf objgroupItem Is System.Windows.Forms.Panel Then
                objgroupItem.Width = Me.flpTreeView.Width - i
            End If
        Next

        If flpTreeView.HorizontalScroll.Visible = False Then
            i = 16
        Else
            i = 36
        End If

        For Each objItem In Me.flpTreeView.Controls
            If TypeOf objItem Is System.Windows.Forms.FlowLayoutPanel Then
                For Each objgroupItem In objItem.Controls
                    If TypeOf objgroupItem Is System.Windows.Forms.Panel Then
                        objgroupItem.Width = Me.flpTreeView.Width - i
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the first content panel tagged with the caption, or Nothing. The Panel return type
    ''' holds the FlowLayoutPanel, which addTreeViewItem assigns back by implicit conversion.
    ''' </summary>
    Private Function GetTVGroup(ByVal tvGroup As String) As Panel

        Dim c As Control


        For Each c In Me.flpTreeView.Controls
            If TypeOf c Is System.Windows.Forms.FlowLayoutPanel Then
                If c.Tag = tvGroup Then
                    Return c
                End If
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Passes the check box's sender on unchanged. That check box's Parent is the item Panel, whose
    ''' Tag holds the caption.
    ''' </summary>
    Private Sub VELVATIXCheckBox_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent VELVATIXTreeView_ItemCheckBox_Clicked(sender, New System.EventArgs())
    End Sub

End Class
