' Event handlers and helpers for the PBSImport control: they open the help link, filter the grid's
' DataView, track user edits and show messages. The combo box and the free-text box both feed
' filterDataView, which rebuilds dvData.RowFilter and rebinds dgData. Row colouring runs through
' setRowColor, either at once or later from Timer1. Edits pass through dgData_CellValueChanged,
' which sets each row's update flag and records edited columns and "!column" oversize markers in
' the CellStyle column. It keeps totalOver in step with those markers, and the combo's fourth
' filter relies on them.
Option Compare Text

Imports System.IO
Imports System.Math

Partial Public Class PBSImport
    Inherits System.Windows.Forms.UserControl

    Private Sub picHelpLink_Click(sender As Object, e As EventArgs) Handles picHelpLink.Click
        ' A helpLink of Nothing compares as empty here, so a missing link does nothing.
        If helpLink > "" Then
            ' A link without "http" anywhere gets the same scheme, https or http, as
            ' GlobalSettings.PBSv12URL.
            If InStr(helpLink, "http", CompareMethod.Text) = 0 Then
                If InStr(GlobalSettings.PBSv12URL, "https", CompareMethod.Text) > 0 Then
                    helpLink = "https://" & helpLink
                Else
                    helpLink = "http://" & helpLink
                End If
            End If

            ' UseShellExecute must be True for a URL to open in its default handler rather than be
            ' run as a program.
            Dim psi As New System.Diagnostics.ProcessStartInfo With {.FileName = helpLink, .UseShellExecute = True}
            Dim bb As System.Diagnostics.Process
            bb = System.Diagnostics.Process.Start(psi)
            ' Process.Start can return Nothing when the shell hands the URL to an already running
            ' process.
            If bb IsNot Nothing Then bb.Dispose()
        End If
    End Sub

    Private Sub picHelpLink_MouseEnter(sender As Object, e As EventArgs) Handles picHelpLink.MouseEnter
        picHelpLink.BorderStyle = BorderStyle.Fixed3D
    End Sub

    Private Sub picHelpLink_MouseLeave(sender As Object, e As EventArgs) Handles picHelpLink.MouseLeave
        picHelpLink.BorderStyle = BorderStyle.None
    End Sub


    Private Sub cboFilter_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboFilter.SelectedIndexChanged
        filterDataView(False)
    End Sub

    Private Sub txtFreeFilter_TextChanged(sender As Object, e As EventArgs) Handles txtFreeFilter.TextChanged
        ' The timer debounces typing: Stop/Start restarts the 300 ms countdown on each keystroke,
        ' and filterDataView(True) skips colouring. Typing "ab" quickly filters twice but colours
        ' once, when Timer1 ticks.
        If xTrim(txtFreeFilter.Text) > "" Then
            txtFreeFilter.BackColor = Color.Yellow
            Timer1.Enabled = True
            Timer1.Interval = 300
            Timer1.Stop()
            Timer1.Start()
            filterDataView(True)
        Else
            txtFreeFilter.BackColor = Color.White
            filterDataView(False)
        End If

    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Disabling the timer makes each burst of typing trigger exactly one tick.
        Timer1.Enabled = False
        setRowColor("Formatting...")
    End Sub

    Public Sub filterDataView(waitForTimerYN As Boolean)
        ' Before data with a UID column is loaded, there is nothing to filter.
        If Not dvData.Table.Columns.Contains("UID") Then Exit Sub

        Dim colType1 As Integer
        Dim currStr, newFilter2 As String
        Dim sought As String()
        Dim tgList, filters As List(Of String)
        Dim filter1 As String = ""

        If cboFilter.SelectedIndex = 0 Then
            filter1 = ""
        ElseIf cboFilter.SelectedIndex = 1 Then
            filter1 = "uid = 0 and update = true"
        ElseIf cboFilter.SelectedIndex = 2 Then
            filter1 = "uid > 0 and update = true"
        ElseIf cboFilter.SelectedIndex = 3 Then
            ' These are the "!column" markers added by dgData_CellValueChanged for oversize
            ' values.
            filter1 = "cellstyle like '*!*'"
        End If


        'Search ALL fields:
        currStr = xTrim(txtFreeFilter.Text)
        Dim str2search As String = currStr
        sought = str2search.Split(" ")
        filters = New List(Of String)
        tgList = New List(Of String)
        colType1 = 0
        ' Each column yields one group that needs every space-separated term, and the groups are
        ' OR-ed. For "red box" over columns A and B the result is "(([A] like '*red*' and [A] like
        ' '*box*') or ([B] like '*red*' and [B] like '*box*'))", so a row matches when a single
        ' column holds all terms.
        If currStr > "" Then
            For Each c As Object In dvData.Table.Columns
                colType1 = c.ExtendedProperties("type")
                tgList.Clear()
                If colType1 = 8 Or colType1 = 10 Or colType1 = 12 Then
                    For Each currder As String In sought
                        ' Backslashes and closing brackets in the column name are escaped so the
                        ' bracketed name stays valid.
                        tgList.Add("[" & c.ColumnName.Replace("\", "\\").Replace("]", "\]") & "] like '*" & escapeLikeValue(currder) & "*'") 'leading AND trailing %'s - and add to targetList1...
                    Next
                    filters.Add("(" & String.Join(" and ", tgList) & ")") 'add targetlist as one call to the filters list...
                End If

                If colType1 >= 3 And colType1 <= 7 Then
                    ' Columns of types 3 to 7 are skipped entirely when NetObj.fnVal gives 0 for
                    ' the whole text; otherwise each term goes through fnVal instead of
                    ' escapeLikeValue.
                    If NetObj.fnVal(currStr) = 0 Then Continue For
                    For Each currder As String In sought
                        tgList.Add("[" & c.ColumnName.Replace("\", "\\").Replace("]", "\]") & "] like '*" & NetObj.fnVal(currder) & "*'") 'leading AND trailing %'s - and add to targetList1...
                    Next
                    filters.Add("(" & String.Join(" and ", tgList) & ")") 'add targetlist as one call to the filters list...
                End If

            Next

            If filters.Count > 0 Then
                newFilter2 = "(" & String.Join(" or ", filters) & ")"
                ' The text filter is AND-ed onto the combo's filter, so both must hold.
                If filter1 > "" Then filter1 &= " and "
                filter1 &= newFilter2
            End If
        End If

        dvData.RowFilter = filter1
        dgData.DataSource = dvData
        lblStatus.Text = "Displaying " & dvData.Count & " Rows ..."
        ' DoEvents lets the grid and row count repaint before the slower colouring pass.
        System.Windows.Forms.Application.DoEvents()
        If Not waitForTimerYN Then setRowColor("Formatting...")

    End Sub

    ''' <summary>
    ''' The quote is doubled to fit inside the '...' literal, and wildcard and bracket characters
    ''' are wrapped in brackets so LIKE reads them literally, e.g. "50%" becomes "50[%]".
    ''' </summary>
    Private Function escapeLikeValue(ByVal value As String) As String
        Dim sb As New System.Text.StringBuilder()
        For Each ch As Char In value
            Select Case ch
                Case "'"c
                    sb.Append("''")
                Case "*"c, "%"c, "["c, "]"c
                    sb.Append("[" & ch & "]")
                Case Else
                    sb.Append(ch)
            End Select
        Next
        Return sb.ToString()
    End Function

    Private Sub dgData_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles dgData.CellEndEdit

    End Sub

    Private Sub dgData_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgData.CellValueChanged

        If Not dvData.Table.Columns.Contains("UID") Then Exit Sub

        Dim msg As String
        Dim colType2 As Integer
        Dim maxSize As Integer
        Dim currCol1 As String
        currCol1 = dgData.Columns(e.ColumnIndex).Name
        ' Skipping the bookkeeping columns also stops this handler from re-entering on its own
        ' writes to update and CellStyle.
        If LCase(currCol1) = "cellstyle" Or LCase(currCol1) = "uid" Or LCase(currCol1) = "update" Then Exit Sub

        dgData.Rows(e.RowIndex).Cells("update").Value = True
        ' Only rows with UID > 0 are coloured and have edited columns listed in CellStyle; rows
        ' with UID 0 just get update set.
        If dgData.Rows(e.RowIndex).Cells("UID").Value > 0 Then
            dgData.CurrentCell.Style.BackColor = Color.Orange
            dgData.Rows(e.RowIndex).Cells(currIndex1).Style.BackColor = Color.Orange
            If xTrim(dgData.Rows(e.RowIndex).Cells("CellStyle").Value) > "" Then
                ' Wrapping both sides in commas matches whole names only, so editing "Name" is not
                ' taken as already listed when CellStyle holds "NEW,FullName".
                If InStr("," & dgData.Rows(e.RowIndex).Cells("CellStyle").Value & ",", "," & currCol1 & ",", CompareMethod.Text) = 0 Then
                    dgData.Rows(e.RowIndex).Cells("CellStyle").Value = dgData.Rows(e.RowIndex).Cells("CellStyle").Value & "," & currCol1
                End If
            Else
                dgData.Rows(e.RowIndex).Cells("CellStyle").Value = "NEW," & currCol1
            End If

        End If

        colType2 = dvData.Table.Columns(currCol1).ExtendedProperties("type")
        maxSize = dvData.Table.Columns(currCol1).ExtendedProperties("size")

        ' msg now holds CellStyle as updated above, and the oversize marker is checked and edited
        ' on it.
        msg = xTrim(dgData.Rows(e.RowIndex).Cells("CellStyle").Value)

        ' Blank values stop here, before the oversize flag, unless a flag is present to remove.
        If xTrim(dgData.Rows(e.RowIndex).Cells(currCol1).Value) = "" And InStr(msg, "!" & currCol1, CompareMethod.Text) = 0 Then Exit Sub

        ' The length is checked after trimming. With size 5, "abcdef" (6) is flagged once: the
        ' marker is appended, the cell turns yellow, and totalOver rises by one.
        If colType2 = 10 And maxSize > 0 And xTrim(dgData.Rows(e.RowIndex).Cells(currCol1).Value).Length > maxSize Then
            If InStr(msg, "!" & currCol1, CompareMethod.Text) = 0 Then
                msg &= ",!" & currCol1
                dgData.Rows(e.RowIndex).Cells(currCol1).Style.BackColor = Color.Yellow
                totalOver += 1
                displayNote()
                ' curr row, add "!" & currcol1 to cellstyle ...
                dgData.Rows(e.RowIndex).Cells("CellStyle").Value = msg
            End If
        Else
            ' Type 1 values that are not true/false text are rewritten through NetObj.fnTrue.
            If colType2 = 1 Then
                'if bool: make text format consistent in case user edits values manually -
                If Not isBoolean(dgData.Rows(e.RowIndex).Cells(currCol1).Value) Then
                    dgData.Rows(e.RowIndex).Cells(currCol1).Value = NetObj.fnTrue(dgData.Rows(e.RowIndex).Cells(currCol1).Value)
                End If

            ElseIf InStr(msg, "!" & currCol1, CompareMethod.Text) > 0 Then 'remove ! from style tag if exists
                ' Only "!column" is removed, so the preceding comma stays in CellStyle.
                msg = msg.Replace("!" & currCol1, "")
                dgData.Rows(e.RowIndex).Cells(currCol1).Style.BackColor = Color.White
                totalOver -= 1
                displayNote()
                dgData.Rows(e.RowIndex).Cells("CellStyle").Value = msg
            End If
        End If
    End Sub

    ''' <summary>
    ''' Accepts a real Boolean, or text that trims to "true" or "false" in any case; Nothing becomes
    ''' "" and returns False.
    ''' </summary>
    Public Function isBoolean(ByVal value As Object) As Boolean
        If TypeOf value Is Boolean Then Return True
        value = Trim(value & "")
        If LCase(value) = "true" Or LCase(value) = "false" Then Return True
        Return False
    End Function

    Private Sub dgData_ColumnWidthChanged(sender As Object, e As DataGridViewColumnEventArgs) Handles dgData.ColumnWidthChanged
        counter1 += 1
        ' Columns wider than 500 pixels are unfrozen.
        If e.Column.Width > 500 Then
            If e.Column.Frozen Then e.Column.Frozen = False
        End If
    End Sub

    Private Sub pnlUpdateOversizeWarn_Click(sender As Object, e As EventArgs) Handles pnlUpdateOversizeWarn.Click, lblUpdateOversizeWarn.Click
        Dim overCount As Integer
        Dim msg As String
        Dim plur = ""
        overCount = lblUpdateOversizeWarn.Tag
        If overCount > 1 Then plur = "s"
        msg = ""
        ' Str puts a leading space before positive numbers, so Str(3) gives the space in "in 3
        ' fields".
        msg = "The data in" & Str(overCount) & " field" & plur & " will be clipped down because you have exceed the max length that is allowed. "
        msg &= "If you wish to continue and clip the data, then proceed as normal with the update, otherwise go back to the previous screen and adjust "
        msg &= "the fields which are highlighted in Yellow or adjust via your Excel file and reload." & vbCrLf & vbCrLf
        msg &= "Tip: " & vbCrLf
        msg &= "- Use the filter in the top left corner to show clipped rows." & vbCrLf
        msg &= "- Field sizes are displayed onscreen during Step 1."
        MsgBox(msg, MsgBoxStyle.Information, "Clipped Data...")
    End Sub

    Public Sub displayFloatingMessage(showYN As Boolean, Optional Line1 As String = "", Optional Line2 As String = "")
        pnlFloatingMsg.Visible = showYN
        If Line2 = "" Then
            txtMsgLine1.Top = 18
            txtMsgLine1.BringToFront()
        Else
            txtMsgLine1.Top = 6
        End If
        txtMsgLine1.Text = Line1
        txtMsgLine2.Text = Line2
        ' DoEvents paints the panel before the caller carries on with its work.
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' PBSImportPanel handles this event and closes on a status of the form "close:result".
    ''' </summary>
    Public Delegate Sub PBSImpEventsEventHandler(ByVal Status As String)

End Class
