' A WinForms form for viewing and editing setup fields that a PeachOnlineServer object returns as
' a delimited string, which is parsed into one shared DataTable. Load starts Timer1, and its first
' tick fetches the data and shows the "Business" category; the label clicks then switch categories
' by refiltering the same table through a DataView, with no new fetch. Edits in column 2 are
' written into each row's NewFieldValue, and any row whose NewFieldValue differs from FieldValue
' is painted yellow. Start packs every differing row from all categories into a delimited string,
' sends it back through updateInfoFields, and then refetches; Cancel refetches and so drops
' pending edits.
Imports System.Data.SqlClient
Imports PeachOnlineServer
Imports System.Data.OleDb

Public Class Options
    ''' <summary>
    ''' Holds the rows of every category at once, so edits made on one tab survive switching to
    ''' another tab until the table is replaced by a refetch.
    ''' </summary>
    Dim dtSetupOpt As New DataTable
    ''' <summary>
    ''' DefaultView of dtSetupOpt that the grid is bound to, so grid row i is dv(i);
    ''' CellValueChanged depends on this to map e.RowIndex back to a data row.
    ''' </summary>
    Dim dv As DataView
    Dim pol As New PeachOnlineServer.PeachOnlineServer
    Dim result As String = ""
    ''' <summary>
    ''' Kept False while DisplayGridData replaces cells, so the CellValueChanged events raised by
    ''' that rebuild are not recorded as user edits.
    ''' </summary>
    Dim dataLoaded As Boolean = False
    ''' <summary>
    ''' True while the current cell holds an uncommitted edit; DisplayGridData then only commits the
    ''' edit instead of rebuilding the grid.
    ''' </summary>
    Dim isDirty As Boolean = False
    Dim currentTab As String = ""
    ''' <summary>
    ''' Tab requested by a label click; once the commit started by DisplayGridData raises
    ''' CellValueChanged, that handler redisplays this tab.
    ''' </summary>
    Dim changeToTab As String = ""

    ''' <summary>
    ''' Lets a caller pass a status string to whichever form handles CPEvents.
    ''' </summary>
    Public Event CPEvents(ByVal Status As String)
    Public Sub CallParentForm(ByVal s As String)

        RaiseEvent CPEvents(s)

    End Sub

    ''' <summary>
    ''' A result starting with "!" is treated as an error text; the exception is shown in a message
    ''' box, and the old table and grid are left as they were.
    ''' </summary>
    Private Sub GetInfoData(ByVal tabSelection As String)

        dgOptions.AutoGenerateColumns = False

        Try

            result = pol.getInfoFields(share_dbLocation, share_serverIP) ' "folder of databases", "server ip address"
            If Mid(result, 1, 1) = "!" Then
                Throw New Exception(result)
            End If

            ' Replaces the whole table, so any NewFieldValue edits not yet sent are lost.
            dtSetupOpt = pol.CreateDataTableFromDX(result)

            currentTab = tabSelection
            DisplayGridData(currentTab)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub
    Private Sub DisplayGridData(ByVal Category As String)

        ' Commits the edit in progress; the commit raises CellValueChanged, which saves the value
        ' and redraws the grid for changeToTab.
        If isDirty = True Then
            dgOptions.EndEdit()
        Else
            dataLoaded = False
            changeToTab = ""
            dv = dtSetupOpt.DefaultView
            If Category = "Options" Then
                ' The "Options" tab merges six categories into one view; it is the only layout
                ' below that shows column 0.
                dv.RowFilter = "(Category = 'Product' or Category = 'Invoice' or Category = 'Order' or Category = 'POS' or Category = 'Reorder' or Category = 'Statement' ) "
            Else
                dv.RowFilter = "Category = '" & Category & "'"

            End If
            ' Clearing the source before binding again makes the grid rebuild its rows from the
            ' new filter.
            dgOptions.DataSource = Nothing
            dgOptions.DataSource = dv
            ' Column 2 cells are replaced per row: FieldType 1 gets a checkbox, and any other
            ' value, including non-numeric text that Val reads as 0, gets a text box.
            For i As Integer = 0 To dv.Count - 1
                If Val(dv(i).Item("FieldType")) = 1 Then
                    Dim CheckCell As New DataGridViewCheckBoxCell
                    dgOptions(2, i) = CheckCell
                    ' Appending "" turns DBNull into an empty string; the box is ticked only for
                    ' the exact text "True", so "true" or "1" shows unticked.
                    If dv(i).Item("NewFieldValue") & "" = "True" Then
                        dgOptions(2, i).Value = True
                    Else
                        dgOptions(2, i).Value = False
                    End If
                Else
                    Dim textCell As New DataGridViewTextBoxCell
                    dgOptions(2, i) = textCell
                    dgOptions(2, i).Value = dv(i).Item("NewFieldValue")
                End If
                ' Marks pending changes, e.g. FieldValue "10" with NewFieldValue "12" paints the
                ' row yellow until the change is sent and refetched.
                If dv(i).Item("FieldValue") & "" <> dv(i).Item("NewFieldValue") & "" Then
                    dgOptions.Rows(i).DefaultCellStyle.BackColor = Color.Yellow
                End If
            Next

            ' Each category sets its own column widths and alignment; a category not named below
            ' keeps whatever layout the grid last had.
            If Category = "Business" Then
                dgOptions.Columns(0).Visible = False
                dgOptions.Columns(1).Width = 120
                dgOptions.Columns(2).Width = 350
                dgOptions.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                dgOptions.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
            End If
            If Category = "Settings" Then
                dgOptions.Columns(0).Visible = False
                dgOptions.Columns(1).Width = 370
                dgOptions.Columns(2).Width = 100
                dgOptions.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                dgOptions.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            End If
            If Category = "Layout" Then
                dgOptions.Columns(0).Visible = False
                dgOptions.Columns(1).Width = 350
                dgOptions.Columns(2).Width = 120
                dgOptions.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                dgOptions.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            End If
            If Category = "Options" Then
                dgOptions.Columns(0).Visible = True
                dgOptions.Columns(0).Width = 110
                dgOptions.Columns(1).Width = 260
                dgOptions.Columns(2).Width = 100
                dgOptions.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                dgOptions.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            End If
            If Category = "Counters" Then
                dgOptions.Columns(0).Visible = False
                dgOptions.Columns(1).Width = 360
                dgOptions.Columns(2).Width = 110
                dgOptions.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                dgOptions.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            End If
            dgOptions.Focus()
            dgOptions.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            ' Expects the filtered view to have at least one row, since it selects the cell in
            ' column 1 of row 0.
            dgOptions.CurrentCell = dgOptions(1, 0)
            ' Set only after the cells have been replaced, so only edits made after this point
            ' reach the table.
            dataLoaded = True
            isDirty = False
        End If

    End Sub
    Private Sub textbox_textchanged()

    End Sub
    ''' <summary>
    ''' The grid starts read-only until chkEdit is ticked, and sorting is turned off on all three
    ''' columns so that grid row order stays the same as dv order.
    ''' </summary>
    Private Sub Options_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        dataLoaded = False
        dgOptions.ReadOnly = True
        dgOptions.AllowUserToOrderColumns = False
        dgOptions.Columns(0).SortMode = DataGridViewColumnSortMode.NotSortable
        dgOptions.Columns(1).SortMode = DataGridViewColumnSortMode.NotSortable
        dgOptions.Columns(2).SortMode = DataGridViewColumnSortMode.NotSortable
        ' The first fetch runs on the timer's first tick, after Load has returned.
        Timer1.Enabled = True
        lblSetup.Cursor = Cursors.Hand
        lblSettings.Cursor = Cursors.Hand
        lblLayout.Cursor = Cursors.Hand
        lblOptions.Cursor = Cursors.Hand
        lblCounters.Cursor = Cursors.Hand


    End Sub
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Turned off at once so the fetch runs a single time.
        Timer1.Enabled = False

        GetInfoData("Business")

    End Sub
    ''' <summary>
    ''' In edit mode only column 2 can be changed, and cell selection lets a single cell be edited;
    ''' leaving edit mode goes back to whole-row selection on the first row.
    ''' </summary>
    Private Sub chkEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkEdit.Click

        If chkEdit.Checked = True Then
            dgOptions.ReadOnly = False
            dgOptions.Columns(0).ReadOnly = True
            dgOptions.Columns(1).ReadOnly = True
            dgOptions.Columns(2).ReadOnly = False
            dgOptions.SelectionMode = DataGridViewSelectionMode.CellSelect
        Else
            dgOptions.ReadOnly = True
            dgOptions.Columns(0).ReadOnly = True
            dgOptions.Columns(1).ReadOnly = True
            dgOptions.Columns(2).ReadOnly = True
            dgOptions.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            dgOptions.CurrentCell = dgOptions(1, 0)
        End If

    End Sub
    ''' <summary>
    ''' Highlights this label's panel and shows its category from the table already loaded; clicking
    ''' the tab already shown only clears any pending switch.
    ''' </summary>
    Private Sub lblSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSetup.Click

        pnlSetup.BackgroundImage = My.Resources.Resources.Blue_Gradient_Button
        pnlSettings.BackgroundImage = My.Resources.Resources.Black_Grid_Header
        pnlLayout.BackgroundImage = My.Resources.Resources.Black_Grid_Header
        pnlOptions.BackgroundImage = My.Resources.Resources.Black_Grid_Header
        pnlCounters.BackgroundImage = My.Resources.Resources.Black_Grid_Header

        If currentTab <> "Business" Then
            changeToTab = "Business"
            currentTab = "Business"
            DisplayGridData(currentTab)
        Else
            changeToTab = ""
        End If
    End Sub
    Private Sub lblSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSettings.Click

        pnlSetup.BackgroundImage = My.Resources.Resources.Black_Grid_Header
        pnlSettings.BackgroundImage = My.Resources.Resources.Blue_Gradient_Button
        pnlLayout.BackgroundImage = My.Resources.Resources.Black_Grid_Header
        pnlOptions.BackgroundImage = My.Resources.Resources.Black_Grid_Header
        pnlCounters.BackgroundImage = My.Resources.Resources.Black_Grid_Header
        If currentTab <> "Settings" Then
            changeToTab = "Settings"
            currentTab = "Settings"
            DisplayGridData(currentTab)
        Else
            changeToTab = ""
        End If
    End Sub
    Private Sub lblLayout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblLayout.Click

        pnlSetup.BackgroundImage = My.Resources.Resources.Black_Grid_Header
        pnlSettings.BackgroundImage = My.Resources.Resources.Black_Grid_Header
        pnlLayout.BackgroundImage = My.Resources.Resources.Blue_Gradient_Button
        pnlOptions.BackgroundImage = My.Resources.Resources.Black_Grid_Header
        pnlCounters.BackgroundImage = My.Resources.Resources.Black_Grid_Header
        If currentTab <> "Layout" Then
            changeToTab = "Layout"
            currentTab = "Layout"
            DisplayGridData(currentTab)
        Else
            changeToTab = ""
        End If
    End Sub
    Private Sub lblOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblOptions.Click

        pnlSetup.BackgroundImage = My.Resources.Resources.Black_Grid_Header
        pnlSettings.BackgroundImage = My.Resources.Resources.Black_Grid_Header
        pnlLayout.BackgroundImage = My.Resources.Resources.Black_Grid_Header
        pnlOptions.BackgroundImage = My.Resources.Resources.Blue_Gradient_Button
        pnlCounters.BackgroundImage = My.Resources.Resources.Black_Grid_Header
        If currentTab <> "Options" Then
            changeToTab = "Options"
            currentTab = "Options"
            DisplayGridData(currentTab)
        Else
            changeToTab = ""
        End If
    End Sub
    Private Sub lblCounters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCounters.Click
        pnlSetup.BackgroundImage = My.Resources.Resources.Black_Grid_Header
        pnlSettings.BackgroundImage = My.Resources.Resources.Black_Grid_Header
        pnlLayout.BackgroundImage = My.Resources.Resources.Black_Grid_Header
        pnlOptions.BackgroundImage = My.Resources.Resources.Black_Grid_Header
        pnlCounters.BackgroundImage = My.Resources.Resources.Blue_Gradient_Button
        If currentTab <> "Counters" Then
            changeToTab = "Counters"
            currentTab = "Counters"
            DisplayGridData(currentTab)
        Else
            changeToTab = ""
        End If
    End Sub
    ''' <summary>
    ''' BeginEdit(True) selects the cell's text so one click starts editing; while the grid is
    ''' read-only it does not enter edit mode.
    ''' </summary>
    Private Sub dgOptions_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgOptions.CellClick

        If e.ColumnIndex = 2 Then
            dgOptions.BeginEdit(True)
        End If

    End Sub
    ''' <summary>
    ''' Once the edit ends, the next DisplayGridData call can rebuild the grid again.
    ''' </summary>
    Private Sub dgOptions_CellEndEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgOptions.CellEndEdit

        isDirty = False

    End Sub
    ''' <summary>
    ''' Saves edits only while edit mode is on and the grid is not being rebuilt.
    ''' </summary>
    Private Sub dgOptions_CellValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgOptions.CellValueChanged

        If chkEdit.Checked = True Then
            If dataLoaded = True Then
                btnStart.Enabled = True
                btnCancel.Enabled = True
                Dim DataField As String = CStr(dv.Item(e.RowIndex).Item("DataField"))
                ' CStr of a checkbox value yields "True" or "False", which matches the "True" test
                ' used when the grid is drawn.
                Dim newData As String = CStr(dgOptions(e.ColumnIndex, e.RowIndex).Value)

                dv.Item(e.RowIndex).Item("NewFieldValue") = newData

                dgOptions.Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.Yellow

                ' A tab switch was waiting on this commit, so the grid is now redrawn for that
                ' tab.
                If changeToTab <> "" Then
                    isDirty = False
                    DisplayGridData(changeToTab)

                End If

            End If
        End If
    End Sub
    ''' <summary>
    ''' Refetches for the current tab, then simulates a click on the Business label so the
    ''' highlighted panel and the grid both move to Business.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        If MsgBox("Cancel ALL Changes? ", MsgBoxStyle.YesNo, "Confirm...") = MsgBoxResult.Yes Then
            GetInfoData(currentTab)
            lblSetup_Click(Nothing, Nothing)
            btnStart.Enabled = False
            btnCancel.Enabled = False
        End If

    End Sub
    ''' <summary>
    ''' Builds rows joined by "~|" with fields joined by "~_"; e.g. two changed rows give
    ''' "Recordcount~_TableName~_FieldName~_FieldValue~|1~_T~_F~_v~|2~_...". The header row is sent
    ''' even when no row has changed.
    ''' </summary>
    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click

        Try
            If MsgBox("Update ALL Changes? ", MsgBoxStyle.YesNo, "Confirm...") = MsgBoxResult.Yes Then

                Dim r As Integer = 0
                Dim RecCount As Integer = 0
                Dim NewGridTable As String = ""
                NewGridTable = ""

                NewGridTable = "Recordcount~_TableName~_FieldName~_FieldValue"

                ' Scans the table rather than the filtered view, so changes from every tab are
                ' sent together.
                For r = 0 To dtSetupOpt.Rows.Count - 1
                    If dtSetupOpt.Rows(r).Item("FieldValue") & "" <> dtSetupOpt.Rows(r).Item("NewFieldValue") & "" Then   ' the change
                        RecCount = RecCount + 1
                        NewGridTable = NewGridTable & "~|" & _
                                        Trim(Str(RecCount)) & "~_" & dtSetupOpt.Rows(r).Item("TableName") & "~_" & _
                                       dtSetupOpt.Rows(r).Item("FieldName") & "~_" & dtSetupOpt.Rows(r).Item("NewFieldValue")
                    End If

                Next

                ' Applied to the whole packed string, so "&" and "<" inside any field value are
                ' also replaced with "^" and "`".
                NewGridTable = NewGridTable.Replace("&", "^").Replace("<", "`")

                result = pol.updateInfoFields(share_dbLocation, NewGridTable, share_serverIP)

                ' On an error result, the Catch shows the message, and the buttons and pending
                ' edits stay as they were.
                If Mid(result, 1, 1) = "!" Then
                    Throw New Exception(result)
                End If


                btnStart.Enabled = False
                btnCancel.Enabled = False

                ' Refetching replaces the table, so rows that were saved lose their yellow
                ' highlight.
                GetInfoData(currentTab)
                DisplayGridData(currentTab)

                MsgBox("All changes have been updated....")

            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fires as soon as a cell holds an uncommitted edit, so Start and Cancel are enabled before
    ''' CellValueChanged runs.
    ''' </summary>
    Private Sub dgOptions_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgOptions.CurrentCellDirtyStateChanged

        isDirty = True
        btnStart.Enabled = True
        btnCancel.Enabled = True

    End Sub
End Class
